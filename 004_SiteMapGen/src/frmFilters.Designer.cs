namespace SiteMapGen {
    [global::Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
    public partial class frmFilters : System.Windows.Forms.Form {
        public frmFilters() {
            Load += new System.EventHandler(frmFilters_Load);
            InitializeComponent();
        }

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

        private System.ComponentModel.IContainer components;

        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent() {
            lblFilters = new System.Windows.Forms.Label();
            txtFilters = new System.Windows.Forms.TextBox();
            btSave = new System.Windows.Forms.Button();
            btCancel = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // lblFilters
            // 
            this.lblFilters.Location = new System.Drawing.Point(12, 9);
            this.lblFilters.Name = "lblFilters";
            this.lblFilters.Size = new System.Drawing.Size(360, 30);
            this.lblFilters.TabIndex = 0;
            this.lblFilters.Text = "URL's containing any of these words are left out of the sitemap. Separate them with commas.";
            // 
            // txtFilters
            // 
            this.txtFilters.Location = new System.Drawing.Point(12, 42);
            this.txtFilters.Multiline = true;
            this.txtFilters.Name = "txtFilters";
            this.txtFilters.Size = new System.Drawing.Size(360, 120);
            this.txtFilters.TabIndex = 1;
            // 
            // btSave
            // 
            this.btSave.Location = new System.Drawing.Point(216, 170);
            this.btSave.Name = "btSave";
            this.btSave.Size = new System.Drawing.Size(75, 23);
            this.btSave.TabIndex = 2;
            this.btSave.Text = "Save";
            this.btSave.UseVisualStyleBackColor = true;
            // 
            // btCancel
            // 
            this.btCancel.Location = new System.Drawing.Point(297, 170);
            this.btCancel.Name = "btCancel";
            this.btCancel.Size = new System.Drawing.Size(75, 23);
            this.btCancel.TabIndex = 3;
            this.btCancel.Text = "Cancel";
            this.btCancel.UseVisualStyleBackColor = true;
            // 
            // frmFilters
            // 
            this.AcceptButton = this.btSave;
            this.CancelButton = this.btCancel;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(384, 205);
            this.Controls.Add(this.btCancel);
            this.Controls.Add(this.btSave);
            this.Controls.Add(this.txtFilters);
            this.Controls.Add(this.lblFilters);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmFilters";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Setup Filtering";
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        private System.Windows.Forms.Label _lblFilters;

        internal virtual System.Windows.Forms.Label lblFilters {
            get { return _lblFilters; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set { _lblFilters = value; }
        }

        private System.Windows.Forms.TextBox _txtFilters;

        internal virtual System.Windows.Forms.TextBox txtFilters {
            get { return _txtFilters; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set { _txtFilters = value; }
        }

        private System.Windows.Forms.Button _btSave;

        internal virtual System.Windows.Forms.Button btSave {
            get { return _btSave; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set {
                System.EventHandler value_Click = new System.EventHandler(btSave_Click);
                if (_btSave != null) {
                    _btSave.Click -= value_Click;
                }

                _btSave = value;
                if (_btSave != null) {
                    _btSave.Click += value_Click;
                }
            }
        }

        private System.Windows.Forms.Button _btCancel;

        internal virtual System.Windows.Forms.Button btCancel {
            get { return _btCancel; }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set {
                System.EventHandler value_Click = new System.EventHandler(btCancel_Click);
                if (_btCancel != null) {
                    _btCancel.Click -= value_Click;
                }

                _btCancel = value;
                if (_btCancel != null) {
                    _btCancel.Click += value_Click;
                }
            }
        }
    }
}
