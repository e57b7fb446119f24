using System;
using Microsoft.VisualBasic;

namespace SiteMapGen {
    [global::Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
    public partial class frmMain : System.Windows.Forms.Form {
        public frmMain() {
            Load += new System.EventHandler(frmMain_Load);
            arrFilter = null;
            strFilter = "";
            strXML = "";
            th = new System.Threading.Thread(new System.Threading.ThreadStart(StartSpider));
            InitializeComponent();
        }

        // Form überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
        [System.Diagnostics.DebuggerNonUserCode()]
        protected override void Dispose(bool disposing) {
            try {
                if (disposing && components != null) {
                    components.Dispose();
                }
            }
            finally {
                base.Dispose(disposing);
            }
        }

        // Wird vom Windows Form-Designer benötigt.
        private System.ComponentModel.IContainer components;

        // Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
        // Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
        // Das Bearbeiten mit dem Code-Editor ist nicht möglich.
        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent() {
            txtSitemap = new System.Windows.Forms.RichTextBox();
            txtURL = new System.Windows.Forms.TextBox();
            Label1 = new System.Windows.Forms.Label();
            MenuStrip1 = new System.Windows.Forms.MenuStrip();
            mnFile = new System.Windows.Forms.ToolStripMenuItem();
            mnExit = new System.Windows.Forms.ToolStripMenuItem();
            mnOptions = new System.Windows.Forms.ToolStripMenuItem();
            mnFilters = new System.Windows.Forms.ToolStripMenuItem();
            SubmitSitemapToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            mnHelp = new System.Windows.Forms.ToolStripMenuItem();
            mnWebsite = new System.Windows.Forms.ToolStripMenuItem();
            mnAbout = new System.Windows.Forms.ToolStripMenuItem();
            btExtract = new System.Windows.Forms.Button();
            lblTotalText = new System.Windows.Forms.Label();
            lblTotal = new System.Windows.Forms.Label();
            lbSuccess = new System.Windows.Forms.ListBox();
            lblSuccess = new System.Windows.Forms.Label();
            btView = new System.Windows.Forms.Button();
            MenuStrip1.SuspendLayout();
            this.SuspendLayout();
            // 
            // txtSitemap
            // 
            this.txtSitemap.Location = new System.Drawing.Point(12, 57);
            this.txtSitemap.Name = "txtSitemap";
            this.txtSitemap.Size = new System.Drawing.Size(688, 355);
            this.txtSitemap.TabIndex = 6;
            this.txtSitemap.Text = "";
            this.txtSitemap.Visible = false;
            // 
            // txtURL
            // 
            this.txtURL.Location = new System.Drawing.Point(56, 31);
            this.txtURL.Name = "txtURL";
            this.txtURL.Size = new System.Drawing.Size(269, 20);
            this.txtURL.TabIndex = 1;
            // 
            // Label1
            // 
            this.Label1.AutoSize = true;
            this.Label1.Location = new System.Drawing.Point(12, 34);
            this.Label1.Name = "Label1";
            this.Label1.Size = new System.Drawing.Size(32, 13);
            this.Label1.TabIndex = 2;
            this.Label1.Text = "URL:";
            // 
            // MenuStrip1
            // 
            this.MenuStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mnFile,
            this.mnOptions,
            this.mnHelp});
            this.MenuStrip1.Location = new System.Drawing.Point(0, 0);
            this.MenuStrip1.Name = "MenuStrip1";
            this.MenuStrip1.Size = new System.Drawing.Size(712, 24);
            this.MenuStrip1.TabIndex = 3;
            this.MenuStrip1.Text = "MenuStrip1";
            // 
            // mnFile
            // 
            this.mnFile.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mnExit});
            this.mnFile.Name = "mnFile";
            this.mnFile.Size = new System.Drawing.Size(37, 20);
            this.mnFile.Text = "File";
            // 
            // mnExit
            // 
            this.mnExit.Name = "mnExit";
            this.mnExit.Size = new System.Drawing.Size(92, 22);
            this.mnExit.Text = "Exit";
            // 
            // mnOptions
            // 
            this.mnOptions.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mnFilters,
            this.SubmitSitemapToolStripMenuItem});
            this.mnOptions.Name = "mnOptions";
            this.mnOptions.Size = new System.Drawing.Size(61, 20);
            this.mnOptions.Text = "Options";
            // 
            // mnFilters
            // 
            this.mnFilters.Name = "mnFilters";
            this.mnFilters.Size = new System.Drawing.Size(158, 22);
            this.mnFilters.Text = "Setup Filtering";
            // 
            // SubmitSitemapToolStripMenuItem
            // 
            this.SubmitSitemapToolStripMenuItem.Name = "SubmitSitemapToolStripMenuItem";
            this.SubmitSitemapToolStripMenuItem.Size = new System.Drawing.Size(158, 22);
            this.SubmitSitemapToolStripMenuItem.Text = "Submit Sitemap";
            // 
            // mnHelp
            // 
            this.mnHelp.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mnWebsite,
            this.mnAbout});
            this.mnHelp.Name = "mnHelp";
            this.mnHelp.Size = new System.Drawing.Size(44, 20);
            this.mnHelp.Text = "Help";
            // 
            // mnWebsite
            // 
            this.mnWebsite.Name = "mnWebsite";
            this.mnWebsite.Size = new System.Drawing.Size(157, 22);
            this.mnWebsite.Text = "Visit our Webite";
            // 
            // mnAbout
            // 
            this.mnAbout.Name = "mnAbout";
            this.mnAbout.Size = new System.Drawing.Size(157, 22);
            this.mnAbout.Text = "About";
            // 
            // btExtract
            // 
            this.btExtract.Location = new System.Drawing.Point(331, 29);
            this.btExtract.Name = "btExtract";
            this.btExtract.Size = new System.Drawing.Size(86, 22);
            this.btExtract.TabIndex = 2;
            this.btExtract.Text = "Extract URL\'s";
            this.btExtract.UseVisualStyleBackColor = true;
            // 
            // lblTotalText
            // 
            this.lblTotalText.AutoSize = true;
            this.lblTotalText.Location = new System.Drawing.Point(515, 34);
            this.lblTotalText.Name = "lblTotalText";
            this.lblTotalText.Size = new System.Drawing.Size(114, 13);
            this.lblTotalText.TabIndex = 4;
            this.lblTotalText.Text = "Total URL\'s Extracted:";
            // 
            // lblTotal
            // 
            this.lblTotal.AutoSize = true;
            this.lblTotal.Location = new System.Drawing.Point(635, 34);
            this.lblTotal.Name = "lblTotal";
            this.lblTotal.Size = new System.Drawing.Size(13, 13);
            this.lblTotal.TabIndex = 5;
            this.lblTotal.Text = "0";
            // 
            // lbSuccess
            // 
            this.lbSuccess.FormattingEnabled = true;
            this.lbSuccess.Location = new System.Drawing.Point(12, 83);
            this.lbSuccess.Name = "lbSuccess";
            this.lbSuccess.Size = new System.Drawing.Size(688, 329);
            this.lbSuccess.TabIndex = 4;
            // 
            // lblSuccess
            // 
            this.lblSuccess.AutoSize = true;
            this.lblSuccess.Location = new System.Drawing.Point(12, 67);
            this.lblSuccess.Name = "lblSuccess";
            this.lblSuccess.Size = new System.Drawing.Size(84, 13);
            this.lblSuccess.TabIndex = 7;
            this.lblSuccess.Text = "Extracted URL\'s";
            // 
            // btView
            // 
            this.btView.Location = new System.Drawing.Point(423, 29);
            this.btView.Name = "btView";
            this.btView.Size = new System.Drawing.Size(86, 22);
            this.btView.TabIndex = 3;
            this.btView.Text = "View SiteMap";
            this.btView.UseVisualStyleBackColor = true;
            // 
            // frmMain
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(712, 424);
            this.Controls.Add(this.btView);
            this.Controls.Add(this.lblSuccess);
            this.Controls.Add(this.lbSuccess);
            this.Controls.Add(this.lblTotal);
            this.Controls.Add(this.lblTotalText);
            this.Controls.Add(this.btExtract);
            this.Controls.Add(this.Label1);
            this.Controls.Add(this.txtURL);
            this.Controls.Add(this.txtSitemap);
            this.Controls.Add(this.MenuStrip1);
            this.Name = "frmMain";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "EvbeZo Google Sitemap Generator";
            MenuStrip1.ResumeLayout(false);
            MenuStrip1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        private System.Windows.Forms.RichTextBox _txtSitemap;

        internal virtual System.Windows.Forms.RichTextBox txtSitemap {
            get { return _txtSitemap; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set { _txtSitemap = value; }
        }

        private System.Windows.Forms.TextBox _txtURL;

        internal virtual System.Windows.Forms.TextBox txtURL {
            get { return _txtURL; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set { _txtURL = value; }
        }

        private System.Windows.Forms.Label _Label1;

        internal virtual System.Windows.Forms.Label Label1 {
            get { return _Label1; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set { _Label1 = value; }
        }

        private System.Windows.Forms.MenuStrip _MenuStrip1;

        internal virtual System.Windows.Forms.MenuStrip MenuStrip1 {
            get { return _MenuStrip1; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set { _MenuStrip1 = value; }
        }

        private System.Windows.Forms.ToolStripMenuItem _mnFile;

        internal virtual System.Windows.Forms.ToolStripMenuItem mnFile {
            get { return _mnFile; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set { _mnFile = value; }
        }

        private System.Windows.Forms.ToolStripMenuItem _mnExit;

        internal virtual System.Windows.Forms.ToolStripMenuItem mnExit {
            get { return _mnExit; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set {
                System.EventHandler value_Click = new System.EventHandler(mnExit_Click);
                if (_mnExit != null) {
                    _mnExit.Click -= value_Click;
                }

                _mnExit = value;
                if (_mnExit != null) {
                    _mnExit.Click += value_Click;
                }
            }
        }

        private System.Windows.Forms.ToolStripMenuItem _mnHelp;

        internal virtual System.Windows.Forms.ToolStripMenuItem mnHelp {
            get { return _mnHelp; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set { _mnHelp = value; }
        }

        private System.Windows.Forms.Button _btExtract;

        internal virtual System.Windows.Forms.Button btExtract {
            get { return _btExtract; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set {
                System.EventHandler value_Click = new System.EventHandler(btExtract_Click);
                if (_btExtract != null) {
                    _btExtract.Click -= value_Click;
                }

                _btExtract = value;
                if (_btExtract != null) {
                    _btExtract.Click += value_Click;
                }
            }
        }

        private System.Windows.Forms.ToolStripMenuItem _mnAbout;

        internal virtual System.Windows.Forms.ToolStripMenuItem mnAbout {
            get { return _mnAbout; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set {
                System.EventHandler value_Click = new System.EventHandler(AboutToolStripMenuItem_Click);
                if (_mnAbout != null) {
                    _mnAbout.Click -= value_Click;
                }

                _mnAbout = value;
                if (_mnAbout != null) {
                    _mnAbout.Click += value_Click;
                }
            }
        }

        private System.Windows.Forms.ToolStripMenuItem _mnOptions;

        internal virtual System.Windows.Forms.ToolStripMenuItem mnOptions {
            get { return _mnOptions; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set { _mnOptions = value; }
        }

        private System.Windows.Forms.ToolStripMenuItem _mnFilters;

        internal virtual System.Windows.Forms.ToolStripMenuItem mnFilters {
            get { return _mnFilters; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set {
                System.EventHandler value_Click = new System.EventHandler(mnFilters_Click);
                if (_mnFilters != null) {
                    _mnFilters.Click -= value_Click;
                }

                _mnFilters = value;
                if (_mnFilters != null) {
                    _mnFilters.Click += value_Click;
                }
            }
        }

        private System.Windows.Forms.ToolStripMenuItem _mnWebsite;

        internal virtual System.Windows.Forms.ToolStripMenuItem mnWebsite {
            get { return _mnWebsite; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set {
                System.EventHandler value_Click = new System.EventHandler(mnWebsite_Click);
                if (_mnWebsite != null) {
                    _mnWebsite.Click -= value_Click;
                }

                _mnWebsite = value;
                if (_mnWebsite != null) {
                    _mnWebsite.Click += value_Click;
                }
            }
        }

        private System.Windows.Forms.ToolStripMenuItem _SubmitSitemapToolStripMenuItem;

        internal virtual System.Windows.Forms.ToolStripMenuItem SubmitSitemapToolStripMenuItem {
            get { return _SubmitSitemapToolStripMenuItem; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set {
                System.EventHandler value_Click = new System.EventHandler(SubmitSitemapToolStripMenuItem_Click);
                if (_SubmitSitemapToolStripMenuItem != null) {
                    _SubmitSitemapToolStripMenuItem.Click -= value_Click;
                }

                _SubmitSitemapToolStripMenuItem = value;
                if (_SubmitSitemapToolStripMenuItem != null) {
                    _SubmitSitemapToolStripMenuItem.Click += value_Click;
                }
            }
        }

        private System.Windows.Forms.Label _lblTotalText;

        internal virtual System.Windows.Forms.Label lblTotalText {
            get { return _lblTotalText; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set { _lblTotalText = value; }
        }

        private System.Windows.Forms.Label _lblTotal;

        internal virtual System.Windows.Forms.Label lblTotal {
            get { return _lblTotal; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set { _lblTotal = value; }
        }

        private System.Windows.Forms.ListBox _lbSuccess;

        internal virtual System.Windows.Forms.ListBox lbSuccess {
            get { return _lbSuccess; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set { _lbSuccess = value; }
        }

        private System.Windows.Forms.Label _lblSuccess;

        internal virtual System.Windows.Forms.Label lblSuccess {
            get { return _lblSuccess; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set { _lblSuccess = value; }
        }

        private System.Windows.Forms.Button _btView;

        internal virtual System.Windows.Forms.Button btView {
            get { return _btView; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set {
                System.EventHandler value_Click = new System.EventHandler(btView_Click);
                if (_btView != null) {
                    _btView.Click -= value_Click;
                }

                _btView = value;
                if (_btView != null) {
                    _btView.Click += value_Click;
                }
            }
        }
        private string[] arrFilter;
        private string strFilter;
        private string strXML;
        private System.Threading.Thread th;

        // checks the URL against the exclusion filter
        public bool isFiltered(string strURL) {
            bool returnResult;
            long x = 0;

            returnResult = false;
            if (strFilter != "") {
                long loopTo = Microsoft.VisualBasic.Information.UBound(arrFilter, 1);
                for (x = 0; x <= loopTo; x++) {
                    if ((Strings.InStr(strURL, arrFilter[(int)x], CompareMethod.Text) > 0) & (Strings.Trim(arrFilter[(int)x]) != "")) {
                        returnResult = true;
                        break;
                    }
                }
            }

            return returnResult;
        }

        private void mnExit_Click(object sender, System.EventArgs e) {
            th.Abort();
            Dispose();
            System.Windows.Forms.Application.Exit();
        }

        private void btExtract_Click(object sender, System.EventArgs e) {

            Scripting.FileSystemObject objFSO = new Scripting.FileSystemObject();

            // The following if statement allows the user to change their mind while the extraction is running. Allowing for a hault to occur during the extraction
            // and procide with the current result.
            if (btExtract.Text == "Stop Extract") {
                th.Abort();
                txtURL.Enabled = true;
                txtSitemap.Text = strXML + "</urlset>";
                btView.Enabled = true;
                btExtract.Text = "Extract URL's";
                Interaction.MsgBox("Sitemap successfully aborted.");
                return;
            }
            else {
                txtURL.Enabled = false;
                txtSitemap.Visible = false;
                lblSuccess.Visible = true;
                lbSuccess.Visible = true;

                btView.Enabled = false;
                btView.Text = "View SiteMap";

                txtSitemap.Text = "";
                lbSuccess.Items.Clear();

                lblTotal.Text = "0";

                var ts = objFSO.OpenTextFile(System.Windows.Forms.Application.StartupPath + @"\filter.cfg", Scripting.IOMode.ForReading, true, Scripting.Tristate.TristateFalse);
                try {
                    strFilter = ts.ReadAll();   // reads the entire filter file into a string
                }
                catch (Exception ex) {
                }

                ts.Close();
                arrFilter = Strings.Split(strFilter, ",");

                try {
                    if (th.ThreadState != System.Threading.ThreadState.Unstarted) {
                        th = new System.Threading.Thread(new System.Threading.ThreadStart(StartSpider));
                    }
                    th.Start();    // starts the extraction in a seperate thread/process

                }
                catch (Exception ex) {
                }
                btExtract.Text = "Stop Extract";
            }

            return;

        }

        private void AboutToolStripMenuItem_Click(object sender, System.EventArgs e) {

            // displays the about form.
            My.MyProject.Forms.frmAbout.Visible = true;
        }

        private void mnFilters_Click(object sender, System.EventArgs e) {

            // displays the filter form
            My.MyProject.Forms.frmFilters.Visible = true;
        }

        private void mnWebsite_Click(object sender, System.EventArgs e) {
            string currentPage;
            currentPage = "http://www.evbezo.example";
            System.Diagnostics.Process.Start(currentPage);
        }

        private void SubmitSitemapToolStripMenuItem_Click(object sender, System.EventArgs e) {
            string currentPage;
            currentPage = "https://www.google.com/webmasters/tools/dashboard";
            System.Diagnostics.Process.Start(currentPage);
        }

        delegate void SetTextDelegate(string InputStr);

        private void SetText(string InputStr) {
            if (InvokeRequired) {
                this.Invoke(new SetTextDelegate(SetText), new object[] { InputStr });
            }
            else {
                this.lblTotal.Text = InputStr;
            }
        }

        delegate void SetstrXMLDelegate(string InputStr);

        private void SetXMLText(string InputStr) {
            if (InvokeRequired) {
                this.Invoke(new SetstrXMLDelegate(SetXMLText), new object[] { InputStr });
            }
            else {
                this.txtSitemap.Text = InputStr;
            }
        }

        delegate void SetExtractButtonDelegate(string InputStr);

        private void SetExtracgButtonText(string InputStr) {
            if (InvokeRequired) {
                this.Invoke(new SetExtractButtonDelegate(SetExtracgButtonText), new object[] { InputStr });
            }
            else {
                this.btExtract.Text = InputStr;
            }
        }

        delegate void SetBooDelegate(bool InputStr);

        private void SetViewEnable(bool InputStr) {
            if (InvokeRequired) {
                this.Invoke(new SetBooDelegate(SetViewEnable), new object[] { InputStr });
            }
            else {
                this.btView.Enabled = InputStr;
            }
        }

        private void SetURLEnable(bool InputStr) {
            if (InvokeRequired) {
                this.Invoke(new SetBooDelegate(SetURLEnable), new object[] { InputStr });
            }
            else {
                this.txtURL.Enabled = InputStr;
            }
        }

        private void SetAddSuccess(object InputStr) {
            if (InvokeRequired) {
                this.Invoke(new SetTextDelegate(SetAddSuccess), new object[] { InputStr });
            }
            else {
                this.lbSuccess.Items.Add(InputStr);
            }
        }

        private void frmMain_Load(System.Object sender, System.EventArgs e) {
            btView.Enabled = false;
            txtSitemap.Visible = false;
        }

        private void btView_Click(object sender, System.EventArgs e) {
            if (btView.Text == "Close Sitemap") {

                // sitemap is to be closed - show the success panel again and hide the text box with the sitemap in it.

                btView.Text = "View Sitemap";

                txtSitemap.Visible = false;
                lbSuccess.Visible = true;
                lblSuccess.Visible = true;

            }
            else {

                // sitemap is to be viewed, show the textbox and hide the success panel.

                btView.Text = "Close Sitemap";
                txtSitemap.Visible = true;
                lbSuccess.Visible = false;
                lblSuccess.Visible = false;

            }

        }

        private void StartSpider() {
            Run_Spider();
        }
    }
}
