namespace JetPack
{
    partial class FrmSplash
    {
        /// <summary>
        /// Variabile di progettazione necessaria.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Pulire le risorse in uso.
        /// </summary>
        /// <param name="disposing">ha valore true se le risorse gestite devono essere eliminate, false in caso contrario.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Codice generato da Progettazione Windows Form

        /// <summary>
        /// Metodo necessario per il supporto della finestra di progettazione.
        /// </summary>
        private void InitializeComponent()
        {
            this.lblAvvio = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // lblAvvio
            // 
            this.lblAvvio.BackColor = System.Drawing.Color.Transparent;
            this.lblAvvio.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.lblAvvio.Font = new System.Drawing.Font("Microsoft Sans Serif", 14F, System.Drawing.FontStyle.Bold);
            this.lblAvvio.ForeColor = System.Drawing.Color.White;
            this.lblAvvio.Location = new System.Drawing.Point(0, 400);
            this.lblAvvio.Name = "lblAvvio";
            this.lblAvvio.Size = new System.Drawing.Size(800, 50);
            this.lblAvvio.Text = "Clicca o premi un tasto per giocare";
            this.lblAvvio.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.lblAvvio.Click += new System.EventHandler(this.Avvia);
            // 
            // FrmSplash
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.BackgroundImage = global::JetPack.Properties.Resources.splashSfondo;
            this.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.ClientSize = new System.Drawing.Size(800, 450);
            this.Controls.Add(this.lblAvvio);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.Name = "FrmSplash";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "JetPack";
            this.Click += new System.EventHandler(this.Avvia);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.Avvia);
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.Label lblAvvio;
    }
}
