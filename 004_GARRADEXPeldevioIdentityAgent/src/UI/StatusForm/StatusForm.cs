/*
 * Holds one header-less list docked to fill the window. Each InitialiseDisplay call rebuilds its
 * rows. A user close is turned into a hide, so the same instance can be shown again.
 */
using System.Collections.Generic;
using System.Windows.Forms;

using GARRADEX.PeldevioCrossCutter;
using GARRADEX.PeldevioIdentityAgent.Resources;

namespace GARRADEX.PeldevioIdentityAgent.UI.StatusForm
{
    /// <summary>
    /// Lists the name and value pairs StateManager hands it, one row each. Closing the window only
    /// hides it, since StateManager shows the same form again.
    /// </summary>
    public class StatusForm : Form
    {
        public StatusForm()
        {
            InitializeComponent();

            this.Text = UserInterfaceStrings.StatusFormTitle;
            if (!DesignMode)
            {
                Icon = Icons.chip;
            }
        }

        public void InitialiseDisplay(Dictionary<string, string> details)
        {
            // Clears first so repeated calls replace the rows; rows follow the dictionary's
            // enumeration order, with the key in the 120-pixel column and the value in the
            // 300-pixel one.
            listViewStatus.Items.Clear();
            foreach (var detail in details)
            {
                listViewStatus.Items.Add(new ListViewItem(new[] { detail.Key, detail.Value }));
            }
        }

        private void StatusForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Other close reasons go ahead, and the form really closes.
            if (e.CloseReason == CloseReason.UserClosing)
            {
                e.Cancel = true;
                Hide();
            }
        }

        #region Windows Form Designer generated code

        private System.Windows.Forms.ListView listViewStatus;

        private void InitializeComponent()
        {
            this.listViewStatus = new System.Windows.Forms.ListView();
            this.SuspendLayout();
            // 
            // listViewStatus
            // 
            this.listViewStatus.Columns.Add(string.Empty, 120);
            this.listViewStatus.Columns.Add(string.Empty, 300);
            this.listViewStatus.Dock = System.Windows.Forms.DockStyle.Fill;
            this.listViewStatus.FullRowSelect = true;
            this.listViewStatus.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None;
            this.listViewStatus.Name = "listViewStatus";
            this.listViewStatus.View = System.Windows.Forms.View.Details;
            // 
            // StatusForm
            // 
            this.ClientSize = new System.Drawing.Size(440, 200);
            this.Controls.Add(this.listViewStatus);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "StatusForm";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.StatusForm_FormClosing);
            this.ResumeLayout(false);
        }
        #endregion Windows Form Designer generated code
    }
}
