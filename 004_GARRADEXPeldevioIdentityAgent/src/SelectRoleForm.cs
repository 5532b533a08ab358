/*
 * Fixes the list's columns once in the constructor from the RolesDisplayType setting. RolesList
 * then fills the rows and selects the first. OK hides the form and passes the selected row's
 * JobRole to AuthenticationWorker.SetRole, so that property must be set before OK is pressed.
 * Cancel, Esc and the close box all hide the form and raise Cancelled.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

using GARRADEX.PeldevioCrossCutter;
using GARRADEX.PeldevioIdentityAgent.Resources;
using GARRADEX.PeldevioIdentityAgent.UI;
using GARRADEX.SpineClient;

namespace GARRADEX.PeldevioIdentityAgent
{
    /// <summary>
    /// Lists the roles the sign-on service returned, one row per role in the configured display
    /// type. OK hands the chosen role to the authentication worker; Cancel (or closing the window)
    /// raises Cancelled.
    /// </summary>
    public class SelectRoleForm : Form, ISelectRoleForm
    {
        public event EventHandler Cancelled;

        /// <summary>
        /// Read once in the constructor; RolesList passes it to each RoleListViewItem so the rows
        /// match the columns built here.
        /// </summary>
        private RoleSelectionDisplayType displayType;

        public SelectRoleForm()
        {
            InitializeComponent();

            this.Text = UserInterfaceStrings.AppTitle;
            if (!DesignMode)
            {
                FormClosing += SelectRoleForm_FormClosing;
                Icon = Icons.chip;
                pictureBox1.Image = Icons.role;
                imageList1.Images.Add(Icons.role);
            }

            labelMainCaption.Text = UserInterfaceStrings.RoleFormTitle;
            labelBody.Text = UserInterfaceStrings.RoleFormBody;
            toolTip1.ToolTipTitle = UserInterfaceStrings.AppTitle;
            toolTip1.SetToolTip(btnOK, UserInterfaceStrings.RoleOKTooltip);
            toolTip1.SetToolTip(btnCancel, UserInterfaceStrings.RoleCancelTooltip);
            toolTip1.SetToolTip(listViewRoles, UserInterfaceStrings.RoleViewTooltip);

            // Parsed ignoring case, so "columnisedfull" also works; a value naming no member makes
            // Enum.Parse throw, and the form can't be built.
            displayType = (RoleSelectionDisplayType)Enum.Parse(typeof(RoleSelectionDisplayType), ConfigReader.GetString(ConfigurationKeys.RolesDisplayType), true);

            // The first column holds the row's image; RoleListViewItem fills the columns after it.
            listViewRoles.Columns.Add(string.Empty, 24);
            switch (displayType)
            {
                case RoleSelectionDisplayType.ColumnisedSimple:
                    listViewRoles.Columns.Add("Organisation", 240);
                    listViewRoles.Columns.Add("Position", 240);
                    break;
                case RoleSelectionDisplayType.ColumnisedFull:
                    listViewRoles.Columns.Add("Organisation", 160);
                    listViewRoles.Columns.Add("Position", 120);
                    listViewRoles.Columns.Add("Staff group", 100);
                    listViewRoles.Columns.Add("Staff sub-group", 100);
                    break;
                // Improved and Traditional both land here and get a single wide Role column.
                default:
                    listViewRoles.Columns.Add("Role", 480);
                    break;
            }
        }

        public List<JobRole> RolesList
        {
            set
            {
                // Replaces rather than appends, so rows from an earlier sign-in are cleared; a
                // null list throws in the foreach.
                listViewRoles.Items.Clear();
                foreach (var role in value)
                {
                    listViewRoles.Items.Add(new RoleListViewItem(role, displayType));
                }
                // Selecting the first row lets Enter accept it at once; with an empty list nothing
                // is selected, and OK only shows the hint.
                if (listViewRoles.Items.Count > 0)
                {
                    listViewRoles.Items[0].Selected = true;
                }
            }
        }

        public AuthenticationBackgroundWorker AuthenticationWorker { get; set; }

        public string UserName
        {
            // The caption becomes the form title, a spaced dash, then the name, replacing the
            // plain title set in the constructor.
            set { labelMainCaption.Text = string.Format("{0} - {1}", UserInterfaceStrings.RoleFormTitle, value); }
        }

        private void BtnOK_Click(object sender, EventArgs e)
        {
            // The tooltip time is configured in seconds; a setting of 5 shows the hint for 5000
            // ms.
            if (listViewRoles.SelectedItems.Count == 0)
            {
                toolTip1.Show(UserInterfaceStrings.RoleNotSelected, listViewRoles, ConfigReader.GetInt32(ConfigurationKeys.ToolTipDurationInSeconds) * 1000);
                return;
            }

            // Hidden before SetRole so the form is gone while the worker carries on; the cast
            // needs each row's Tag to hold a JobRole.
            Hide();
            AuthenticationWorker.SetRole((JobRole)listViewRoles.SelectedItems[0].Tag);
        }

        private void BtnCancel_Click(object sender, EventArgs e)
        {
            // Hidden, not closed, before Cancelled is raised, so the owner may show it again; Esc
            // reaches here too, as btnCancel is the CancelButton.
            Hide();

            if (Cancelled != null)
                Cancelled(this, new EventArgs());
        }

        // Closing the window is a cancel; the form is only hidden so it can be shown again.
        private void SelectRoleForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Other close reasons, such as Windows shutting down, are let through.
            if (e.CloseReason == CloseReason.UserClosing)
            {
                e.Cancel = true;
                BtnCancel_Click(this, new EventArgs());
            }
        }

        #region Windows Form Designer generated code

        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Label labelMainCaption;
        private System.Windows.Forms.Label labelBody;
        private System.Windows.Forms.PictureBox pictureBox1;
        private System.Windows.Forms.ListView listViewRoles;
        private System.Windows.Forms.ImageList imageList1;
        private System.Windows.Forms.Panel panel2;
        private System.Windows.Forms.Button btnOK;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.ToolTip toolTip1;

        /// <summary>
        /// components owns imageList1 and toolTip1, so disposing it frees both along with the form.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.labelMainCaption = new System.Windows.Forms.Label();
            this.labelBody = new System.Windows.Forms.Label();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.listViewRoles = new System.Windows.Forms.ListView();
            this.imageList1 = new System.Windows.Forms.ImageList(this.components);
            this.panel2 = new System.Windows.Forms.Panel();
            this.btnOK = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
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
            // labelBody
            // 
            this.labelBody.Location = new System.Drawing.Point(90, 55);
            this.labelBody.Name = "labelBody";
            this.labelBody.Size = new System.Drawing.Size(460, 20);
            this.labelBody.Text = "Body";
            // 
            // pictureBox1
            // 
            this.pictureBox1.Location = new System.Drawing.Point(16, 20);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(64, 64);
            this.pictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.pictureBox1.TabStop = false;
            // 
            // listViewRoles
            // 
            this.listViewRoles.FullRowSelect = true;
            this.listViewRoles.HideSelection = false;
            this.listViewRoles.Location = new System.Drawing.Point(16, 90);
            this.listViewRoles.MultiSelect = false;
            this.listViewRoles.Name = "listViewRoles";
            this.listViewRoles.ShowItemToolTips = true;
            this.listViewRoles.Size = new System.Drawing.Size(532, 210);
            this.listViewRoles.SmallImageList = this.imageList1;
            this.listViewRoles.TabIndex = 0;
            this.listViewRoles.View = System.Windows.Forms.View.Details;
            // 
            // panel2
            // 
            this.panel2.Controls.Add(this.btnOK);
            this.panel2.Controls.Add(this.btnCancel);
            this.panel2.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(564, 51);
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(334, 10);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(100, 30);
            this.btnOK.TabIndex = 1;
            this.btnOK.Text = "OK";
            this.btnOK.UseVisualStyleBackColor = true;
            this.btnOK.Click += new System.EventHandler(this.BtnOK_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(451, 10);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(100, 30);
            this.btnCancel.TabIndex = 2;
            this.btnCancel.Text = "Cancel";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.BtnCancel_Click);
            // 
            // SelectRoleForm
            // 
            this.AcceptButton = this.btnOK;
            this.CancelButton = this.btnCancel;
            this.BackColor = System.Drawing.SystemColors.Window;
            this.ClientSize = new System.Drawing.Size(564, 362);
            this.Controls.Add(this.listViewRoles);
            this.Controls.Add(this.pictureBox1);
            this.Controls.Add(this.labelBody);
            this.Controls.Add(this.labelMainCaption);
            this.Controls.Add(this.panel2);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SelectRoleForm";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.TopMost = true;
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.panel2.ResumeLayout(false);
            this.ResumeLayout(false);
        }
        #endregion Windows Form Designer generated code
    }
}
