// Stand-in for the PDF reader's ActiveX control, a renderer that is not rebuilt here. It draws no
// page: it shows the name of the file it was given.
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace AxAcroPDFLib
{
    public class AxAcroPDF : Control, ISupportInitialize
    {
        public AxHost.State OcxState { get; set; }

        public void BeginInit()
        {
        }

        public void EndInit()
        {
        }

        public bool LoadFile(string fileName)
        {
            this.Text = Path.GetFileName(fileName);
            this.Invalidate();
            return File.Exists(fileName);
        }

        public void setView(string view)
        {
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            TextRenderer.DrawText(e.Graphics, this.Text, this.Font, this.ClientRectangle, Color.Black);
        }
    }
}
