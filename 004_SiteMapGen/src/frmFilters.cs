/*
 * Edits the exclusion list stored in filter.cfg beside the executable. Load reads the whole file
 * into the box, Save overwrites the file with the box's text and closes, and Cancel closes without
 * writing.
 */
namespace SiteMapGen {
    public partial class frmFilters {

        private string strFilterFile = System.Windows.Forms.Application.StartupPath + @"\filter.cfg";

        private void frmFilters_Load(System.Object sender, System.EventArgs e) {
            // The create flag makes a missing file open as empty rather than fail.
            Scripting.FileSystemObject objFSO = new Scripting.FileSystemObject();

            // shows the comma separated exclusion list that Extract reads
            var ts = objFSO.OpenTextFile(strFilterFile, Scripting.IOMode.ForReading, true, Scripting.Tristate.TristateFalse);
            txtFilters.Text = ts.ReadAll();
            ts.Close();
        }

        private void btSave_Click(object sender, System.EventArgs e) {
            Scripting.FileSystemObject objFSO = new Scripting.FileSystemObject();

            var ts = objFSO.OpenTextFile(strFilterFile, Scripting.IOMode.ForWriting, true, Scripting.Tristate.TristateFalse);
            ts.Write(txtFilters.Text);
            ts.Close();
            Close();
        }

        private void btCancel_Click(object sender, System.EventArgs e) {
            Close();
        }
    }
}
