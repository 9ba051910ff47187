/*
 * Builds a resizable, screen-centred window whose public picture box fills the client area and
 * stretches any assigned image to fit.
 */
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace RalroDor
{
    public class frmHuellas : Form
    {
        public PictureBox ptbhuella;

        private IContainer components = null;

        public frmHuellas()
        {
            InitializeComponent();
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
            ptbhuella = new PictureBox();
            ((ISupportInitialize)ptbhuella).BeginInit();
            SuspendLayout();
            // 
            // ptbhuella
            // 
            ptbhuella.Dock = DockStyle.Fill;
            ptbhuella.Location = new Point(0, 0);
            ptbhuella.Name = "ptbhuella";
            ptbhuella.Size = new Size(284, 361);
            ptbhuella.SizeMode = PictureBoxSizeMode.StretchImage;
            ptbhuella.TabIndex = 0;
            ptbhuella.TabStop = false;
            // 
            // frmHuellas
            // 
            AutoScaleDimensions = new SizeF(7F, 15F);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size(284, 361);
            Controls.Add(ptbhuella);
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "frmHuellas";
            ShowIcon = false;
            StartPosition = FormStartPosition.CenterScreen;
            Text = "Huella";
            ((ISupportInitialize)ptbhuella).EndInit();
            ResumeLayout(false);
        }
    }
}
