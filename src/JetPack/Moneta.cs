using System;
using System.Windows.Forms;

namespace JetPack
{
    /// <summary>
    /// A coin or a shield. A row of them grows one by one in front of a nearby Zapper.
    /// </summary>
    public class Moneta : Sprite
    {
        //-----------------Membri-----------------

        private static Timer tMov = new Timer();

        //--Controlla se è presente almeno la presenta di una moneta
        static public bool monete { set; get; } = true;

        Form1 frmGame;
        int velocitaMoneta;
        bool creataMonetaVicino = false;
        int indiceMoneta = 0;
        bool MonetaGiaColpita = false;
        bool MonetaUscita = false;

        private System.ComponentModel.IContainer components;

        public Zapper ZapperVicino
        {
            private get; set;
        }

        Sprite Barry;

        Random rnd = new Random();

        //-----------------Costruttore-----------------

        public Moneta(Sprite Barry, int velocitaMoneta , Form1 frmGame, int indiceMoneta = 0): base()
        {
            // Every new coin sets the shared timer's interval, which changes the speed of all
            // coins on screen.
            tMov.Interval = velocitaMoneta; //Salgo il sali e scendi delle monete
            tMov.Enabled = true;
            tMov.Tick += TMov_Tick;

            this.Barry = Barry;
            this.frmGame = frmGame;
            this.velocitaMoneta = velocitaMoneta;
            this.indiceMoneta = indiceMoneta;

            // Indices 0 and 1 are hidden and do not collide; they only start the row of coins.
            if(this.indiceMoneta == 0 || this.indiceMoneta == 1) //Rendo invisibili le prima due monete
            {
                Visible = false;
                Enabled = false;
            }

            // Index 4 is the last coin in a row, so it does not create another.
            if(this.indiceMoneta == 4){ //Creo moneta di supporto
                creataMonetaVicino = true;
            }


            InitializeComponent();
        }

        private void TMov_Tick(object sender, EventArgs e)
        {
            if(MonetaUscita == false)
            {
                Left -= 3;

                if (Left <= -Width) //Verifico se si trova fuori dalla visuale
                {
                    MonetaUscita = true;
                    tMov.Tick -= TMov_Tick;
                    // When the last coin of a row leaves the screen, the static flag lets a new
                    // row be placed.
                    if(indiceMoneta == 4) { monete = true; } //Rendo le moneta di nuovo true affinchè si svolge nuovamente tutto in maniera casuale 
                    Enabled = false;
                    Visible = false;
                    frmGame.pcbMain.Controls.Remove(this);
                }

                // A new coin is added only while there is at least one coin width of space, plus
                // 10 px, before the Zapper; each coin creates at most one.
                if(ZapperVicino != null && (ZapperVicino.Left - (Left + Width) + 10) >= Width && creataMonetaVicino == false) //Farà nascere la monete successive nella stessa linea
                {
                    creataMonetaVicino = true;
                    // The child gets the next index, so a row starting at 0 stops at index 4.
                    Moneta m2 = new Moneta(Barry, velocitaMoneta, frmGame, indiceMoneta + 1);
                    m2.Position(Left + Width + 10, Top);
                    m2.Width = 25;
                    m2.Height = 25;
                    // rnd.Next(0, 30) returns 0 about once in 30, roughly 3.3%.
                    if(rnd.Next(0, 30) == 0) { //Circa 3% di possibilità che la moneta sia il cappellino
                        m2.Image = Properties.Resources.shield;
                        m2.Tag = "scudo";
                    }
                    else { //La maggior parte di volte sarà una moneta
                        m2.Image = Properties.Resources.coins;
                        m2.Tag = "moneta";
                    }
                    m2.ZapperVicino = ZapperVicino;
                    frmGame.pcbMain.Controls.Add(m2);
                }

                if (Enabled && MonetaGiaColpita == false && ((Left <= Barry.Left + Barry.Width && Left + Width >= Barry.Left) && (Barry.Top + Barry.Height >= Top && Barry.Top <= Top + Height) )) { //Collisione

                    // A shield is not given while Barry is in a vehicle, but it still counts as a
                    // coin pickup.
                    if ((string)this.Tag == "scudo" && frmGame.veicolo == -1) //Assume lo scudo solo se Barry non sta utilizzando il veicolo
                    {
                        frmGame.scudo = true;
                        Barry.Immagini[0].Clear();   Barry.Immagini[0].Add(Properties.Resources.barry1Scudo); Barry.Immagini[0].Add(Properties.Resources.barry2Scudo);
                        Barry.Immagini[1].Clear();   Barry.Immagini[1].Add(Properties.Resources.risingScudo);
                        Barry.Immagini[2].Clear();   Barry.Immagini[2].Add(Properties.Resources.fallingScudo);
                    }

                    MonetaGiaColpita = true;
                    MonetaRaccolta();
                }
            }
        }


        private void MonetaRaccolta() //Colpita questa funzione si esegue
        {
            frmGame.pcbMain.Controls.Remove(this);
            // Every pickup adds 5, shields included.
            frmGame.moneteRaccolte += 5;
            frmGame.AggiornaMonete();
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
