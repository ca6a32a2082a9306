using System;
using System.Media;
using System.Windows.Forms;

namespace JetPack
{
    /// <summary>
    /// Splash screen: a click or a key opens the game. It stays hidden while the game runs and closes
    /// with it, which ends Application.Run.
    /// </summary>
    public partial class FrmSplash : Form
    {
        //-----------------Membri-----------------

        SoundPlayer musica = new SoundPlayer(Properties.Resources.theme);

        //-----------------Costruttore-----------------

        public FrmSplash()
        {
            InitializeComponent();
        }

        //--------Metodi--------

        private void Avvia(object sender, EventArgs e)
        {
            Hide();
            Form1 frmGame = new Form1();
            //Chiuso il gioco termina il programma
            frmGame.FormClosed += (s, a) => { musica.Stop(); Close(); };
            frmGame.Show();
            musica.PlayLooping();
        }
    }
}
