using System.Drawing;
using System.Windows.Forms;
using RalroDor;
using Xunit;

public class DialogTests
{
    [Fact]
    public void FrmFoto_ShowsItsPlaceholder_ThenThePhotoGiven()
    {
        using (var form = new frmFoto())
        {
            Assert.NotNull(form.ptbFoto.BackgroundImage);
            var photo = new Bitmap(640, 480);
            form.ptbFoto.Image = photo;
            form.Show();
            Application.DoEvents();
            Assert.True(form.Visible);
            Assert.Same(photo, form.ptbFoto.Image);
            form.Close();
        }
    }

    [Fact]
    public void FrmHuellas_ShowsTheFingerprintGiven()
    {
        using (var form = new frmHuellas())
        {
            var print = new Bitmap(300, 400);
            form.ptbhuella.Image = print;
            form.Show();
            Application.DoEvents();
            Assert.True(form.Visible);
            Assert.Same(print, form.ptbhuella.Image);
            form.Close();
        }
    }
}
