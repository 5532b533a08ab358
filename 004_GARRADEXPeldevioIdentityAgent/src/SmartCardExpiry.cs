/*
 * Shows a modal notice whose result is the DialogResult of the button pressed: Yes or No when an
 * update is offered, OK when it is forced. MessageType sets the title, Detail the body text, and
 * MustUpdate swaps the buttons; all three are set before the dialog is shown.
 */
using System;
using System.Windows.Forms;

using GARRADEX.PeldevioCrossCutter;
using GARRADEX.PeldevioIdentityAgent.Resources;

namespace GARRADEX.PeldevioIdentityAgent
{
    /// <summary>
    /// Tells of a card expiry or a sign-on error. When the update is not forced it is offered as
    /// Yes/No; a forced one only has OK.
    /// </summary>
    public class SmartCardExpiry : Form, ISmartCardExpiry
    {
        public SmartCardExpiry()
        {
            InitializeComponent();

            this.Text = UserInterfaceStrings.AppTitle;
            if (!DesignMode)
            {
                Icon = Icons.chip;
                pictureBox1.Image = Icons.expiry;
            }
        }

        public ErrorMessageType MessageType
        {
            set
            {
                // Expiry gets the expiry title; any other value, General included, gets the
                // general title.
                labelMainCaption.Text = value == ErrorMessageType.Expiry ? UserInterfaceStrings.SmartCardExpiryTitleExpiry : UserInterfaceStrings.SmartCardExpiryTitleGeneral;
            }
        }

        public bool MustUpdate
        {
            set
            {
                // OK sits in the same spot as No, so only one of them shows; when OK is shown,
                // Enter and Esc both return OK, leaving no way to decline.
                btnYes.Visible = !value;
                btnNo.Visible = !value;
                btnOK.Visible = value;
                AcceptButton = value ? btnOK : btnYes;
                CancelButton = value ? btnOK : btnNo;
            }
        }

        public string Detail
        {
            set { labelDetail.Text = value; }
        }

        #region Windows Form Designer generated code

        private System.Windows.Forms.Label labelMainCaption;
        private System.Windows.Forms.Label labelDetail;
        private System.Windows.Forms.PictureBox pictureBox1;
        private System.Windows.Forms.Panel panel2;
        private System.Windows.Forms.Button btnYes;
        private System.Windows.Forms.Button btnNo;
        private System.Windows.Forms.Button btnOK;

        private void InitializeComponent()
        {
            this.labelMainCaption = new System.Windows.Forms.Label();
            this.labelDetail = new System.Windows.Forms.Label();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.panel2 = new System.Windows.Forms.Panel();
            this.btnYes = new System.Windows.Forms.Button();
            this.btnNo = new System.Windows.Forms.Button();
            this.btnOK = new System.Windows.Forms.Button();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.panel2.SuspendLayout();
            this.SuspendLayout();
            // 
            // labelMainCaption
            // 
            this.labelMainCaption.ForeColor = System.Drawing.SystemColors.HotTrack;
            this.labelMainCaption.Font = new System.Drawing.Font("Segoe UI", 14F);
            this.labelMainCaption.Location = new System.Drawing.Point(90, 20);
            this.labelMainCaption.Name = "labelMainCaption";
            this.labelMainCaption.Size = new System.Drawing.Size(460, 30);
            this.labelMainCaption.Text = "Title";
            // 
            // labelDetail
            // 
            this.labelDetail.Location = new System.Drawing.Point(90, 60);
            this.labelDetail.Name = "labelDetail";
            this.labelDetail.Size = new System.Drawing.Size(460, 160);
            this.labelDetail.Text = "Detail";
            // 
            // pictureBox1
            // 
            this.pictureBox1.Location = new System.Drawing.Point(16, 20);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(64, 64);
            this.pictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.pictureBox1.TabStop = false;
            // 
            // panel2
            // 
            this.panel2.Controls.Add(this.btnYes);
            this.panel2.Controls.Add(this.btnNo);
            this.panel2.Controls.Add(this.btnOK);
            this.panel2.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(564, 51);
            // 
            // btnYes
            // 
            this.btnYes.DialogResult = System.Windows.Forms.DialogResult.Yes;
            this.btnYes.Location = new System.Drawing.Point(334, 10);
            this.btnYes.Name = "btnYes";
            this.btnYes.Size = new System.Drawing.Size(100, 30);
            this.btnYes.Text = "Yes";
            this.btnYes.UseVisualStyleBackColor = true;
            // 
            // btnNo
            // 
            this.btnNo.DialogResult = System.Windows.Forms.DialogResult.No;
            this.btnNo.Location = new System.Drawing.Point(451, 10);
            this.btnNo.Name = "btnNo";
            this.btnNo.Size = new System.Drawing.Size(100, 30);
            this.btnNo.Text = "No";
            this.btnNo.UseVisualStyleBackColor = true;
            // 
            // btnOK
            // 
            this.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.btnOK.Location = new System.Drawing.Point(451, 10);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(100, 30);
            this.btnOK.Text = "OK";
            this.btnOK.UseVisualStyleBackColor = true;
            this.btnOK.Visible = false;
            // 
            // SmartCardExpiry
            // 
            this.AcceptButton = this.btnYes;
            this.CancelButton = this.btnNo;
            this.BackColor = System.Drawing.SystemColors.Window;
            this.ClientSize = new System.Drawing.Size(564, 282);
            this.Controls.Add(this.labelDetail);
            this.Controls.Add(this.pictureBox1);
            this.Controls.Add(this.labelMainCaption);
            this.Controls.Add(this.panel2);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SmartCardExpiry";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.TopMost = true;
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.panel2.ResumeLayout(false);
            this.ResumeLayout(false);
        }
        #endregion Windows Form Designer generated code
    }
}
