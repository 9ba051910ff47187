/*
 * Builds a fixed-size dialog showing one picture box, public so callers can change what it
 * displays.
 */
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace RalroDor
{
    public class frmFoto : Form
    {
        /// <summary>
        /// Its stretched background image comes from the form's resources; at x=3, the 640-wide box
        /// fits the 645x481 client area.
        /// </summary>
        public PictureBox ptbFoto;

        private IContainer components = null;

        public frmFoto()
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
            ComponentResourceManager resources = new ComponentResourceManager(typeof(frmFoto));
            ptbFoto = new PictureBox();
            ((ISupportInitialize)ptbFoto).BeginInit();
            SuspendLayout();
            // 
            // ptbFoto
            // 
            ptbFoto.BackgroundImage = (Image)resources.GetObject("ptbFoto.BackgroundImage");
            ptbFoto.BackgroundImageLayout = ImageLayout.Stretch;
            ptbFoto.Location = new Point(3, 0);
            ptbFoto.Name = "ptbFoto";
            ptbFoto.Size = new Size(640, 480);
            ptbFoto.TabIndex = 0;
            ptbFoto.TabStop = false;
            // 
            // frmFoto
            // 
            AutoScaleDimensions = new SizeF(7F, 15F);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size(645, 481);
            Controls.Add(ptbFoto);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "frmFoto";
            Text = "Imagen";
            ((ISupportInitialize)ptbFoto).EndInit();
            ResumeLayout(false);
        }
    }
}
