/*
 * Closes the About dialog when its OK button is clicked.
 */
namespace SiteMapGen {
    public partial class frmAbout {

        private void btOK_Click(object sender, System.EventArgs e) {
            Close();
        }
    }
}
