/*
 * Provides the Visual Basic application model for a C# project. MyApplication sets the startup
 * options and names frmMain as the main form. MyProject creates one application object and one
 * forms holder on first use, and MyForms hands out a cached instance of each form type.
 */
namespace SiteMapGen.My {
    using Microsoft.VisualBasic.ApplicationServices;

    // The application object that a Visual Basic project would get from its My template.
    internal class MyApplication : WindowsFormsApplicationBase {
        [System.Diagnostics.DebuggerStepThrough()]
        public MyApplication() : base(AuthenticationMode.Windows) {
            this.IsSingleInstance = false;
            this.EnableVisualStyles = true;
            this.SaveMySettingsOnExit = true;
            // The process ends when frmMain closes, even if the About or Filters window is still
            // open.
            this.ShutdownStyle = ShutdownMode.AfterMainFormCloses;
        }

        [System.Diagnostics.DebuggerStepThrough()]
        protected override void OnCreateMainForm() {
            // Going through My.Forms makes the main window the same instance that other code
            // reaches as Forms.frmMain.
            this.MainForm = My.MyProject.Forms.frmMain;
        }
    }

    // My.Application and My.Forms: one default instance of each form, made again once it is closed.
    internal static class MyProject {
        private static MyApplication m_Application;
        private static MyForms m_Forms;

        internal static MyApplication Application {
            get {
                if (m_Application == null) {
                    m_Application = new MyApplication();
                }
                return m_Application;
            }
        }

        internal static MyForms Forms {
            get {
                if (m_Forms == null) {
                    m_Forms = new MyForms();
                }
                return m_Forms;
            }
        }

        internal sealed class MyForms {
            private frmMain m_frmMain;
            private frmAbout m_frmAbout;
            private frmFilters m_frmFilters;

            public frmMain frmMain {
                get { return Create(ref m_frmMain); }
            }

            public frmAbout frmAbout {
                get { return Create(ref m_frmAbout); }
            }

            public frmFilters frmFilters {
                get { return Create(ref m_frmFilters); }
            }

            private static T Create<T>(ref T instance) where T : System.Windows.Forms.Form, new() {
                // Closing a form shown non-modally disposes it, so the next access builds a new
                // one instead of returning an object that can no longer be shown.
                if (instance == null || instance.IsDisposed) {
                    instance = new T();
                }
                return instance;
            }
        }
    }
}
