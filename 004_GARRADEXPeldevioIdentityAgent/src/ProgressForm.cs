/*
 * Shows sign-in progress in a fixed, top-most window with no control box and no taskbar button.
 * Its owner sets Progress and CancelEnabled from outside. Pressing cancel disables the button and
 * raises UserPressedCancel, and the owner decides what to do.
 */
using System;
using System.Windows.Forms;

using GARRADEX.PeldevioCrossCutter;
using GARRADEX.PeldevioIdentityAgent.Resources;

namespace GARRADEX.PeldevioIdentityAgent
{
    /// <summary>
    /// Shows how far the sign-in has got, with a cancel button that raises UserPressedCancel.
    /// </summary>
    public class ProgressForm : Form, IProgressForm
    {
        public event EventHandler UserPressedCancel;

        /// <summary>
        /// Icons are set only outside the designer.
        /// </summary>
        public ProgressForm()
        {
            InitializeComponent();

            this.Text = UserInterfaceStrings.AppTitle;
            if (!DesignMode)
            {
                Icon = Icons.chip;
                pictureBox1.Image = Icons.progress;
            }

            labelMainCaption.Text = UserInterfaceStrings.Authenticating;
            labelMessage.Text = UserInterfaceStrings.ProgressMessage;
        }

        /// <summary>
        /// Goes straight to the progress bar, whose range is left at the default 0 to 100; a value
        /// outside that range throws.
        /// </summary>
        public int Progress
        {
            set { progressBar1.Value = value; }
        }

        public bool CancelEnabled
        {
            set { btnCancel.Enabled = value; }
        }

        private void BtnCancel_Click(object sender, EventArgs e)
        {
            // Cancelling can only be asked for once per sign-in.
            btnCancel.Enabled = false;

            // Raised only when a handler is subscribed; the button stays disabled until
            // CancelEnabled turns it back on.
            if (UserPressedCancel != null)
                UserPressedCancel(this, new EventArgs());
        }

        #region Windows Form Designer generated code

        private System.Windows.Forms.Label labelMainCaption;
        private System.Windows.Forms.Label labelMessage;
        private System.Windows.Forms.PictureBox pictureBox1;
        private System.Windows.Forms.ProgressBar progressBar1;
        private System.Windows.Forms.Button btnCancel;

        private void InitializeComponent()
        {
            this.labelMainCaption = new System.Windows.Forms.Label();
            this.labelMessage = new System.Windows.Forms.Label();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.progressBar1 = new System.Windows.Forms.ProgressBar();
            this.btnCancel = new System.Windows.Forms.Button();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.SuspendLayout();
            // 
            // labelMainCaption
            // 
            this.labelMainCaption.ForeColor = System.Drawing.SystemColors.HotTrack;
            this.labelMainCaption.Font = new System.Drawing.Font("Segoe UI", 14F);
            this.labelMainCaption.Location = new System.Drawing.Point(90, 20);
            this.labelMainCaption.Name = "labelMainCaption";
            this.labelMainCaption.Size = new System.Drawing.Size(320, 30);
            this.labelMainCaption.Text = "Title";
            // 
            // labelMessage
            // 
            this.labelMessage.Location = new System.Drawing.Point(90, 55);
            this.labelMessage.Name = "labelMessage";
            this.labelMessage.Size = new System.Drawing.Size(320, 20);
            this.labelMessage.Text = "Message";
            // 
            // pictureBox1
            // 
            this.pictureBox1.Location = new System.Drawing.Point(16, 20);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(64, 64);
            this.pictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.pictureBox1.TabStop = false;
            // 
            // progressBar1
            // 
            this.progressBar1.Location = new System.Drawing.Point(90, 85);
            this.progressBar1.Name = "progressBar1";
            this.progressBar1.Size = new System.Drawing.Size(320, 20);
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(310, 120);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(100, 30);
            this.btnCancel.Text = "Cancel";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.BtnCancel_Click);
            // 
            // ProgressForm
            // 
            this.BackColor = System.Drawing.SystemColors.Window;
            this.ClientSize = new System.Drawing.Size(430, 165);
            this.ControlBox = false;
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.progressBar1);
            this.Controls.Add(this.pictureBox1);
            this.Controls.Add(this.labelMessage);
            this.Controls.Add(this.labelMainCaption);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Name = "ProgressForm";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.TopMost = true;
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.ResumeLayout(false);
        }
        #endregion Windows Form Designer generated code
    }
}
