using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace JetPack
{
    /// <summary>
    /// PictureBox with image states: Immagini[s] holds the frames of state s, cycled by tFace.
    /// </summary>
    public class Sprite : PictureBox
    {
        //-----------------Membri-----------------

        private int stato;
        public int VelocitaAnima { get; set; }
        public int ImmagineAttuale;
        public int StatiTotali { get; private set; } = -1;
        public Timer tFace = new Timer();
        public Timer tRun = new Timer();

        private int deltaXMovimento;

        private System.ComponentModel.IContainer components;

        //Struttura di liste per supportare stati di immagini
        public List<List<Image>> Immagini = new List<List<Image>>();

        //Se Sprite viene impostato da un valore di uno stato ad un altro è consigliato assumere il primo frame di queste ultime
        public int Stato
        {
            get { return stato; }
            set
            {
                stato = value;
                ImmagineAttuale = 0;
            }
        }

        //-----------------Costruttore-----------------
        public Sprite(PictureBoxSizeMode SizeMode = PictureBoxSizeMode.Zoom)
        {
            InitializeComponent();
            this.BackColor = Color.Transparent; //Rendo trasparente lo sfondo
            this.SizeMode = SizeMode;
            this.BackgroundImageLayout = ImageLayout.Zoom; //Lo sprite occuperà lo spazio tutto della picturebox

        }
        public Sprite(System.ComponentModel.IContainer container, PictureBoxSizeMode SizeMode = PictureBoxSizeMode.Zoom) : this(SizeMode)
        {
            container.Add(this);
            InitializeComponent();
        }

        //--------Metodi--------

        //Modifica la coordinata y e x dello sprite
        public void Position(int x, int y)
        {
            this.Left = x;
            this.Top = y;
        }

        //Avvia un timer che andrà a modificare l'immagine in base al centesimo di secondo passato nel parametro
        public void Anima(int c = 100)
        {
            // Only starts when the current state has at least one frame; a state index that does
            // not exist throws.
            if(Immagini[stato] != null && Immagini[stato].Count >= 1)
            {
                VelocitaAnima = c;
                tFace.Interval = VelocitaAnima;
                tFace.Enabled = true;
                // Removing before adding keeps exactly one handler, so repeated calls do not speed
                // up the animation.
                tFace.Tick -= TFace_Tick;
                tFace.Tick += TFace_Tick;
            }
        }

        public void StopAnima()
        {
            tFace.Enabled = false;
        }

        private void TFace_Tick(object sender, EventArgs e)
        {
            // The interval is read again on every tick, so changing VelocitaAnima takes effect on
            // the next frame.
            tFace.Interval = VelocitaAnima;
            // The modulo wraps the frame index: with 4 frames it goes 0,1,2,3,0.
            ImmagineAttuale = (ImmagineAttuale + 1) % Immagini[stato].Count; 
            Image = Immagini[stato][ImmagineAttuale];
        }

        //Per assumere l'effetto di scivolare lo sprite fa un movimento lungo l'asse x senza variare l'asse y
        public void Corri(int c ,int deltaX)
        {
            deltaXMovimento = deltaX;
            tRun.Interval = c;
            tRun.Enabled = true;
            // Each call adds one more handler, so calling twice moves the sprite by 2 × deltaX per
            // tick.
            tRun.Tick += TRun_Tick;
        }

        private void TRun_Tick(object sender, EventArgs e)
        {
            Left += deltaXMovimento;
        }

        //Aggiunta un nuovo stato ad Immagini, lo stato del parametro sarà un intero successivo a quello fino a quel momento più alto ricopito da Sprite.
        public void AggiungiStato(int nStato)
        {
            // States must be added in order 0,1,2…; any other number throws, so indices always
            // match positions in Immagini.
            if(nStato == StatiTotali + 1)
            {
                StatiTotali++;
                Immagini.Add(new List<Image>());
            }
            else throw new ArgumentException("Numero dello stato non consecutivo a quelli precedenti");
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
        }

    }
}
