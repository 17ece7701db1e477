namespace Com.Elbetec {
    partial class EmailClientPrefsControl {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent() {
            this.ClientHotmail = new System.Windows.Forms.RadioButton();
            this.ClientYahoo = new System.Windows.Forms.RadioButton();
            this.ClientDefault = new System.Windows.Forms.RadioButton();
            this.SuspendLayout();
            // 
            // ClientHotmail
            // 
            this.ClientHotmail.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.ClientHotmail.Location = new System.Drawing.Point(2, 50);
            this.ClientHotmail.Name = "ClientHotmail";
            this.ClientHotmail.Size = new System.Drawing.Size(230, 24);
            this.ClientHotmail.TabIndex = 5;
            this.ClientHotmail.Text = " Hotmail";
            this.ClientHotmail.CheckedChanged += new System.EventHandler(this.ClientDefault_CheckedChanged);
            // 
            // ClientYahoo
            // 
            this.ClientYahoo.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.ClientYahoo.Location = new System.Drawing.Point(2, 23);
            this.ClientYahoo.Name = "ClientYahoo";
            this.ClientYahoo.Size = new System.Drawing.Size(232, 26);
            this.ClientYahoo.TabIndex = 4;
            this.ClientYahoo.Text = " Yahoo! Mail";
            this.ClientYahoo.CheckedChanged += new System.EventHandler(this.ClientDefault_CheckedChanged);
            // 
            // ClientDefault
            // 
            this.ClientDefault.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.ClientDefault.Checked = true;
            this.ClientDefault.Location = new System.Drawing.Point(2, 0);
            this.ClientDefault.Name = "ClientDefault";
            this.ClientDefault.Size = new System.Drawing.Size(232, 20);
            this.ClientDefault.TabIndex = 3;
            this.ClientDefault.TabStop = true;
            this.ClientDefault.Text = " <Filled in>";
            this.ClientDefault.CheckedChanged += new System.EventHandler(this.ClientDefault_CheckedChanged);
            // 
            // EmailClientPrefsControl
            // 
            this.Controls.Add(this.ClientHotmail);
            this.Controls.Add(this.ClientYahoo);
            this.Controls.Add(this.ClientDefault);
            this.Name = "EmailClientPrefsControl";
            this.Size = new System.Drawing.Size(238, 76);
            this.Load += new System.EventHandler(this.EmailClientPrefsControl_Load);
            this.ResumeLayout(false);

        }
        internal System.Windows.Forms.RadioButton ClientHotmail;
        internal System.Windows.Forms.RadioButton ClientYahoo;
        internal System.Windows.Forms.RadioButton ClientDefault;

        #endregion
    }
}
