using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace JetPack
{
    /// <summary>
    /// Electric barrier scrolling left; touching it kills Barry on foot or costs him his vehicle.
    /// </summary>
    public class Zapper : Sprite
    {

        //-----------------Membri-----------------

        //Lista di tutti gli Zappers, vero anche se si trova fuori dalla visuale
        static public List<Zapper> zappers = new List<Zapper>();

        //Rendo staticamente veri i parametri sottostanti in tutte le classi così da facilitare certi aspetti
        static public bool CollisioneAvvenuta = false; 

        public bool ZapperColpito = false;

        private Timer tMov = new Timer();
        private Form1 frmGame;
        Sprite Barry;

        private System.ComponentModel.IContainer components;
        

        //-----------------Costruttore-----------------
        public Zapper(int velocita, Form1 frmGame, Sprite Barry) : base()
        {
            InitializeComponent();
            this.frmGame = frmGame;
            tMov.Interval = velocita; //Velocità dello raso orizontale
            tMov.Enabled = true;
            tMov.Tick += TMov_Tick;
            this.Barry = Barry;
        }

        private void TMov_Tick(object sender, EventArgs e)
        {
            // Moves 3 px per tick, the same as coins, so a coin row keeps its spacing in front of
            // the zapper.
            Left -= 3; //Movimento orizontale verso sinistra

            if (Left <= -Width) //Controllo se lo zapper è uscito dalla finestira di gioco
            {
                tMov.Enabled = false;
                frmGame.pcbMain.Controls.Remove(this);
                // On leaving the screen the zapper is taken off the form list and the last zapper
                // index goes down by one.
                frmGame.zappers.Remove(this);
                frmGame.IndiceUltimoZapper--;
                Dispose();
            }

            if (CollisioneAvvenuta == true)
            {
                tFace.Enabled = false;
                Image = Properties.Resources.zapperEmpty;
            }

            if (CollisioneAvvenuta == false && ZapperColpito == false)
            {

                // Horizontal overlap is tested both ways: the zapper's left edge inside Barry's
                // span (minus 20 px), or Barry's left edge inside the zapper.
                if ( ((Left <= Barry.Left + Barry.Width - 20 && Left >= Barry.Left) || (Barry.Left >= Left && Barry.Left <= Left + Width)) && ((Barry.Top + Barry.Height >= Top && Barry.Top <= Top + Height) ) )
                {
                    if (frmGame.scudo == false)
                    {
                        CollisioneBarry();
                    }
                    else //Collisione scudo
                    {
                        // A shield absorbs the hit: the zapper goes away, Barry's unshielded
                        // frames return, and the shield is used up.
                        Enabled = false;
                        frmGame.pcbMain.Controls.Remove(this);
                        Barry.Immagini[0].Clear(); Barry.Immagini[0].Add(Properties.Resources.barry1); Barry.Immagini[0].Add(Properties.Resources.barry2);
                        Barry.Immagini[1].Clear(); Barry.Immagini[1].Add(Properties.Resources.rising);
                        Barry.Immagini[2].Clear(); Barry.Immagini[2].Add(Properties.Resources.falling);
                        
                        frmGame.scudo = false;
                    }
                    // Marks the zapper as used, so it never hits Barry again after the shield or
                    // vehicle absorbs it.
                    ZapperColpito = true; //Lo zappers è stato colpito
                }

            }
        }

        /// <summary>
        /// Same outcome as a missile hit: death on foot, or loss of the vehicle.
        /// </summary>
        private void CollisioneBarry()
        {
            if (frmGame.veicolo == -1) //Se Barry è a piedi
            {
                tFace.Enabled = false; //Disabilito l'animazione dello zapper
                CollisioneAvvenuta = true;
                Image = Properties.Resources.zapperEmpty;
                frmGame.SpazioPremuto = false;
                Barry.Stato = 0; //Aggiorno Barry alle immagini che non comprendono il veicolo;
                Barry.Immagini[0].Clear(); Barry.Immagini[0].Add(Properties.Resources.scossa1);
                Barry.Immagini[0].Add(Properties.Resources.scossa2); Barry.Immagini[0].Add(Properties.Resources.scossa3); Barry.Immagini[0].Add(Properties.Resources.scossa4);
                // Unhooking the key handler stops the player from flying while dead.
                frmGame.KeyDown -= frmGame.Form1_KeyDown;
                frmGame.BarryMorto = true;
                frmGame.CoordinataTopMorte = Barry.Top;
                frmGame.tmrScore.Enabled = false;

                //Caduta morte
                if (frmGame.tmrGravita.Enabled == false)
                {
                    // Gravity is turned on so the dead body falls.
                    frmGame.tmrGravita.Enabled = true;
                }
            }
            else //Se Barry è con veicolo
            {
                Visible = false;
                frmGame.veicolo = -1; //Senza veicolo
                //Ripristinazione Barry senza veicolo
                frmGame.SpazioPremuto = false;
                frmGame.puoPremereSpazio = true;
                frmGame.tmrGravita.Enabled = false;
                frmGame.tmrMov.Enabled = true;
                // Standard size 40 × 35 and the normal frames are restored after the vehicle is
                // lost.
                Barry.Image = null;
                Barry.Immagini[0].Clear(); Barry.Immagini[0].Add(Properties.Resources.barry1); Barry.Immagini[0].Add(Properties.Resources.barry2);
                Barry.Immagini[1].Clear(); Barry.Immagini[1].Add(Properties.Resources.rising);
                Barry.Immagini[2].Clear(); Barry.Immagini[2].Add(Properties.Resources.falling);
                Barry.Anima(100);
                Barry.Height = 40;
                Barry.Width = 35;

                // Above y = 340 Barry falls, using gravity and the rising frame.
                if(Barry.Top <= 340)
                {
                    frmGame.tmrGravita.Enabled = true;
                    Barry.Image = Properties.Resources.rising;
                }
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            components.Add(tMov); components.Add(tFace);
        }

    }
}
