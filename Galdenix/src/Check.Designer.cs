namespace Galdenix
{
    partial class Check
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        private void InitializeComponent()
        {
            this.BoxCheck = new Galdenix.MeCheck();
            this.SuspendLayout();
            // 
            // BoxCheck
            // 
            this.BoxCheck.AutoSize = true;
            this.BoxCheck.Dock = System.Windows.Forms.DockStyle.Fill;
            this.BoxCheck.Location = new System.Drawing.Point(1, 1);
            this.BoxCheck.Name = "BoxCheck";
            this.BoxCheck.Size = new System.Drawing.Size(68, 18);
            this.BoxCheck.TabIndex = 0;
            this.BoxCheck.UseVisualStyleBackColor = true;
            // 
            // Check
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.BackColor = System.Drawing.Color.Transparent;
            this.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None;
            this.Controls.Add(this.BoxCheck);
            this.Name = "Check";
            this.Padding = new System.Windows.Forms.Padding(1);
            this.Size = new System.Drawing.Size(70, 20);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        private MeCheck BoxCheck;
    }
}
