namespace SiteMapGen {
    static class Program {
        // starts the application, which opens frmMain (see My.MyApplication).
        [System.STAThread()]
        static void Main(string[] args) {
            My.MyProject.Application.Run(args);
        }
    }
}
