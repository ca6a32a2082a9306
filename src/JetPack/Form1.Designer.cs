namespace JetPack
{
    partial class Form1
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
            this.components = new System.ComponentModel.Container();
            this.pcbMain = new System.Windows.Forms.PictureBox();
            this.lblPunteggio = new System.Windows.Forms.Label();
            this.pcbMonete = new System.Windows.Forms.PictureBox();
            this.lblMonete = new System.Windows.Forms.Label();
            this.tmrMov = new System.Windows.Forms.Timer(this.components);
            this.tmrGravita = new System.Windows.Forms.Timer(this.components);
            this.tmrScore = new System.Windows.Forms.Timer(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.pcbMain)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pcbMonete)).BeginInit();
            this.pcbMain.SuspendLayout();
            this.SuspendLayout();
            // 
            // pcbMain
            // 
            this.pcbMain.BackgroundImage = global::JetPack.Properties.Resources.sfondo;
            this.pcbMain.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.pcbMain.Controls.Add(this.lblPunteggio);
            this.pcbMain.Controls.Add(this.pcbMonete);
            this.pcbMain.Controls.Add(this.lblMonete);
            this.pcbMain.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pcbMain.Location = new System.Drawing.Point(0, 0);
            this.pcbMain.Name = "pcbMain";
            this.pcbMain.Size = new System.Drawing.Size(800, 450);
            this.pcbMain.TabIndex = 0;
            this.pcbMain.TabStop = false;
            // 
            // lblPunteggio
            // 
            this.lblPunteggio.AutoSize = true;
            this.lblPunteggio.BackColor = System.Drawing.Color.Transparent;
            this.lblPunteggio.Font = new System.Drawing.Font("Microsoft Sans Serif", 14F, System.Drawing.FontStyle.Bold);
            this.lblPunteggio.ForeColor = System.Drawing.Color.White;
            this.lblPunteggio.Location = new System.Drawing.Point(12, 9);
            this.lblPunteggio.Name = "lblPunteggio";
            this.lblPunteggio.Text = "0 m";
            // 
            // pcbMonete
            // 
            this.pcbMonete.BackColor = System.Drawing.Color.Transparent;
            this.pcbMonete.Image = global::JetPack.Properties.Resources.Jetpack_Joyride_Coins_1_;
            this.pcbMonete.Location = new System.Drawing.Point(14, 40);
            this.pcbMonete.Name = "pcbMonete";
            this.pcbMonete.Size = new System.Drawing.Size(20, 20);
            this.pcbMonete.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.pcbMonete.TabStop = false;
            // 
            // lblMonete
            // 
            this.lblMonete.AutoSize = true;
            this.lblMonete.BackColor = System.Drawing.Color.Transparent;
            this.lblMonete.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Bold);
            this.lblMonete.ForeColor = System.Drawing.Color.Gold;
            this.lblMonete.Location = new System.Drawing.Point(38, 40);
            this.lblMonete.Name = "lblMonete";
            this.lblMonete.Text = "0";
            // 
            // tmrMov
            // 
            this.tmrMov.Enabled = true;
            this.tmrMov.Interval = 20;
            this.tmrMov.Tick += new System.EventHandler(this.tmrMov_Tick);
            // 
            // tmrGravita
            // 
            this.tmrGravita.Interval = 20;
            this.tmrGravita.Tick += new System.EventHandler(this.tmrGravita_Tick);
            // 
            // tmrScore
            // 
            this.tmrScore.Enabled = true;
            this.tmrScore.Interval = 100;
            this.tmrScore.Tick += new System.EventHandler(this.tmrScore_Tick);
            // 
            // Form1
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.ClientSize = new System.Drawing.Size(800, 450);
            this.Controls.Add(this.pcbMain);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.Name = "Form1";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "JetPack";
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.Form1_KeyDown);
            this.KeyUp += new System.Windows.Forms.KeyEventHandler(this.Form1_KeyUp);
            ((System.ComponentModel.ISupportInitialize)(this.pcbMain)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pcbMonete)).EndInit();
            this.pcbMain.ResumeLayout(false);
            this.pcbMain.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        public System.Windows.Forms.PictureBox pcbMain;
        private System.Windows.Forms.Label lblPunteggio;
        private System.Windows.Forms.PictureBox pcbMonete;
        private System.Windows.Forms.Label lblMonete;
        public System.Windows.Forms.Timer tmrMov;
        public System.Windows.Forms.Timer tmrGravita;
        public System.Windows.Forms.Timer tmrScore;
    }
}
