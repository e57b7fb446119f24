namespace SiteMapGen {
    public partial class frmAbout {

        private void frmAbout_Load(System.Object sender, System.EventArgs e) {
            lblVersion.Text = "Version " + System.Windows.Forms.Application.ProductVersion;
        }

        private void btOK_Click(object sender, System.EventArgs e) {
            Close();
        }
    }
}
