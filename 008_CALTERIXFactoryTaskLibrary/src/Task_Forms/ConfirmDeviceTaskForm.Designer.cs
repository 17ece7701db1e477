namespace CALTERIX.Factory.TaskLibrary.Task_Forms
{
    partial class ConfirmDeviceTaskForm
    {
        private System.ComponentModel.IContainer components = null;

        CALTERIX.WinForms.Controls.TIFlowLayoutPanel tiFlowLayoutPanel1;
        CALTERIX.WinForms.Controls.TIWebBrowser tiWebBrowser1;
        CALTERIX.WinForms.Controls.CenteredFlowLayoutPanel centeredFlowLayoutPanel1;
        CALTERIX.WinForms.Controls.TISimpleButton tiSimpleButton1;
        CALTERIX.WinForms.Controls.TISimpleButton tiSimpleButton2;
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        #region Windows Form Designer generated code
        private void InitializeComponent()
        {
            this.tiFlowLayoutPanel1 = new CALTERIX.WinForms.Controls.TIFlowLayoutPanel();
            this.tiWebBrowser1 = new CALTERIX.WinForms.Controls.TIWebBrowser();
            this.centeredFlowLayoutPanel1 = new CALTERIX.WinForms.Controls.CenteredFlowLayoutPanel();
            this.tiSimpleButton1 = new CALTERIX.WinForms.Controls.TISimpleButton();
            this.tiSimpleButton2 = new CALTERIX.WinForms.Controls.TISimpleButton();
            this.tiFlowLayoutPanel1.SuspendLayout();
            this.centeredFlowLayoutPanel1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.tiSimpleButton1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.tiSimpleButton2)).BeginInit();
            this.SuspendLayout();
            // 
            // tiFlowLayoutPanel1
            // 
            this.tiFlowLayoutPanel1.Controls.Add(this.tiWebBrowser1);
            this.tiFlowLayoutPanel1.Controls.Add(this.centeredFlowLayoutPanel1);
            this.tiFlowLayoutPanel1.Location = new System.Drawing.Point(12, 12);
            this.tiFlowLayoutPanel1.Name = "tiFlowLayoutPanel1";
            this.tiFlowLayoutPanel1.Size = new System.Drawing.Size(493, 422);
            this.tiFlowLayoutPanel1.TabIndex = 0;
            // 
            // tiWebBrowser1
            // 
            this.tiWebBrowser1.Body_Html = "";
            this.tiWebBrowser1.Body_Margin = new System.Windows.Forms.Padding(0);
            this.tiWebBrowser1.Default_Tooltip_Location = DevExpress.Utils.ToolTipLocation.RightCenter;
            this.tiWebBrowser1.IsWebBrowserContextMenuEnabled = false;
            this.tiWebBrowser1.Location = new System.Drawing.Point(3, 3);
            this.tiWebBrowser1.MinimumSize = new System.Drawing.Size(20, 20);
            this.tiWebBrowser1.Name = "tiWebBrowser1";
            this.tiWebBrowser1.Route_Links_To_External_Browser = true;
            this.tiWebBrowser1.ScriptErrorsSuppressed = true;
            this.tiWebBrowser1.Size = new System.Drawing.Size(490, 365);
            this.tiWebBrowser1.TabIndex = 0;
            // 
            // centeredFlowLayoutPanel1
            // 
            this.centeredFlowLayoutPanel1.Controls.Add(this.tiSimpleButton1);
            this.centeredFlowLayoutPanel1.Controls.Add(this.tiSimpleButton2);
            this.centeredFlowLayoutPanel1.Location = new System.Drawing.Point(3, 374);
            this.centeredFlowLayoutPanel1.Name = "centeredFlowLayoutPanel1";
            this.centeredFlowLayoutPanel1.Size = new System.Drawing.Size(490, 33);
            this.centeredFlowLayoutPanel1.TabIndex = 1;
            // 
            // tiSimpleButton1
            // 
            this.tiSimpleButton1.Location = new System.Drawing.Point(167, 3);
            this.tiSimpleButton1.Name = "tiSimpleButton1";
            this.tiSimpleButton1.Size = new System.Drawing.Size(75, 26);
            this.tiSimpleButton1.TabIndex = 0;
            this.tiSimpleButton1.Text = "OK";
            this.tiSimpleButton1.DialogResult = System.Windows.Forms.DialogResult.OK;
            // 
            // tiSimpleButton2
            // 
            this.tiSimpleButton2.Location = new System.Drawing.Point(248, 3);
            this.tiSimpleButton2.Name = "tiSimpleButton2";
            this.tiSimpleButton2.Size = new System.Drawing.Size(75, 26);
            this.tiSimpleButton2.TabIndex = 1;
            this.tiSimpleButton2.Text = "Cancel";
            this.tiSimpleButton2.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            // 
            // ConfirmDeviceTaskForm
            // 
            this.Appearance.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(235)))), ((int)(((byte)(235)))), ((int)(((byte)(235)))));
            this.Appearance.Options.UseBackColor = true;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.AutoSize = true;
            this.ClientSize = new System.Drawing.Size(517, 421);
            this.Controls.Add(this.tiFlowLayoutPanel1);
            this.MaximizeBox = false;
            this.Name = "ConfirmDeviceTaskForm";
            this.Text = "ConfirmDeviceTaskForm";
            this.Title = "ConfirmDeviceTaskForm";
            this.tiFlowLayoutPanel1.ResumeLayout(false);
            this.centeredFlowLayoutPanel1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.tiSimpleButton1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.tiSimpleButton2)).EndInit();
            this.ResumeLayout(false);

        }
        #endregion
    }
}
