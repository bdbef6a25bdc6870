namespace MireRa
{
    partial class frmPDFViewer
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmPDFViewer));
            this.axAcroPDF2 = new AxAcroPDFLib.AxAcroPDF();
            this.backgroundWorker1 = new System.ComponentModel.BackgroundWorker();
            this.lblProgressBar = new System.Windows.Forms.Label();
            this.PictureBoxWaiting = new System.Windows.Forms.PictureBox();
            ((System.ComponentModel.ISupportInitialize)(this.axAcroPDF2)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.PictureBoxWaiting)).BeginInit();
            this.SuspendLayout();
            // 
            // axAcroPDF2
            // 
            this.axAcroPDF2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.axAcroPDF2.Enabled = true;
            this.axAcroPDF2.Location = new System.Drawing.Point(0, 0);
            this.axAcroPDF2.Name = "axAcroPDF2";
            this.axAcroPDF2.OcxState = ((System.Windows.Forms.AxHost.State)(resources.GetObject("axAcroPDF2.OcxState")));
            this.axAcroPDF2.Size = new System.Drawing.Size(593, 405);
            this.axAcroPDF2.TabIndex = 0;
            // 
            // backgroundWorker1
            // 
            this.backgroundWorker1.DoWork += new System.ComponentModel.DoWorkEventHandler(this.backgroundWorker1_DoWork);
            this.backgroundWorker1.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(this.backgroundWorker1_RunWorkerCompleted);
            // 
            // lblProgressBar
            // 
            this.lblProgressBar.AutoSize = true;
            this.lblProgressBar.BackColor = System.Drawing.Color.White;
            this.lblProgressBar.Font = new System.Drawing.Font("Microsoft Sans Serif", 11F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblProgressBar.Location = new System.Drawing.Point(191, 257);
            this.lblProgressBar.Name = "lblProgressBar";
            this.lblProgressBar.Size = new System.Drawing.Size(260, 18);
            this.lblProgressBar.TabIndex = 2;
            this.lblProgressBar.Text = "Generating Oximetry Summary Report";
            // 
            // PictureBoxWaiting
            // 
            this.PictureBoxWaiting.BackColor = System.Drawing.Color.White;
            this.PictureBoxWaiting.Image = global::MireRa.Properties.Resources.Waiting;
            this.PictureBoxWaiting.Location = new System.Drawing.Point(145, 99);
            this.PictureBoxWaiting.Name = "PictureBoxWaiting";
            this.PictureBoxWaiting.Size = new System.Drawing.Size(337, 184);
            this.PictureBoxWaiting.TabIndex = 3;
            this.PictureBoxWaiting.TabStop = false;
            // 
            // frmPDFViewer
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.ClientSize = new System.Drawing.Size(593, 405);
            this.Controls.Add(this.lblProgressBar);
            this.Controls.Add(this.PictureBoxWaiting);
            this.Controls.Add(this.axAcroPDF2);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MinimizeBox = false;
            this.Name = "frmPDFViewer";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Report Viewer";
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.frmPDFViewer_FormClosed);
            this.Load += new System.EventHandler(this.frmPDFViewer_Load);
            ((System.ComponentModel.ISupportInitialize)(this.axAcroPDF2)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.PictureBoxWaiting)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private AxAcroPDFLib.AxAcroPDF axAcroPDF2;
        private System.ComponentModel.BackgroundWorker backgroundWorker1;
        private System.Windows.Forms.Label lblProgressBar;
        private System.Windows.Forms.PictureBox PictureBoxWaiting;
    }
}
