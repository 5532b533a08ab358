/*
 * Wraps a Windows Forms tray icon and its context menu, which holds Status, a separator, Logoff
 * and Exit. Menu clicks and left clicks on the icon are passed on as the public events for the
 * owner to handle. SetIconState swaps the tray icon and records whether the state counts as
 * connected. NotifyUser, ShowLogOffMenuItem and HideLogOffMenuItem can be called from any thread:
 * each one uses the menu strip's Invoke to re-run itself on the thread that created the strip. The
 * constructor creates the menu's handle so that this thread check works.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using GARRADEX.PeldevioIdentityAgent.Resources;
using static GARRADEX.PeldevioCrossCutter.Logging;
using GARRADEX.PeldevioCrossCutter;

namespace GARRADEX.PeldevioIdentityAgent
{
    public class NotificationArea : INotificationArea, IDisposable
    {
        /// <summary>
        /// Win32 call used with SM_CXSMICON to ask for the system's small icon width in pixels.
        /// </summary>
        [DllImport("user32.dll")]
        public static extern int GetSystemMetrics(int nIndex);
        public const int SM_CXSMICON = 49;

        /// <summary>
        /// Raised with this object as sender, from the Logoff and cache handlers below.
        /// </summary>
        public event EventHandler CacheCredentials;
        public event EventHandler LogOff;
        /// <summary>
        /// Raised only for left mouse clicks on the tray icon. A right click opens the context menu
        /// instead.
        /// </summary>
        public event EventHandler Click;
        public event EventHandler ApplicationExiting;
        public event EventHandler Status;
        /// <summary>
        /// Set by SetIconState: true only for SystemTrayIcon.Connected, false for NotConnected and
        /// Error.
        /// </summary>
        private bool Connected { get; set; } 

        /// <summary>
        /// These delegates let the public methods re-run themselves on the UI thread through
        /// Control.Invoke.
        /// </summary>
        private delegate void ShowLogOffMenuItemDelegate();
        private delegate void HideLogOffMenuItemDelegate();
        private delegate void NotifyUserDelegate(ToolTipIcon icon, string title, string description);

        /// <summary>
        /// Card events call this from reader threads; the balloon is shown on the UI thread, whose
        /// message loop paints and closes it.
        /// </summary>
        public void NotifyUser(ToolTipIcon icon, string title, string description)
        {
            // Invoke is synchronous, so a reader thread waits here until the UI thread has shown
            // the balloon.
            if (cmsNotificationMenuItems.InvokeRequired)
                cmsNotificationMenuItems.Invoke(new NotifyUserDelegate(NotifyUser), icon, title, description);
            else
                UpdateBalloon(icon, title, description);
        }

        public NotificationArea()
        {
            // Must run first, because the handle below and the menu item lookup in
            // HideLogOffMenuItem need the controls to exist.
            InitializeComponent();
            // The menu's handle ties it to the creating (UI) thread, so InvokeRequired is true on
            // other threads.
            IntPtr handle = cmsNotificationMenuItems.Handle;
            // Logoff stays hidden until a role is set and ShowLogOffMenuItem is called.
            HideLogOffMenuItem();
        }

        /// <summary>
        /// Maps the state to an embedded 16-pixel icon. An unknown value leaves both the icon and
        /// Connected as they were, and Error counts as not connected.
        /// </summary>
        public void SetIconState(SystemTrayIcon systemTrayIcon)
        {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(NotificationArea));
            Assembly myAssembly = Assembly.GetExecutingAssembly();

            int iSmallX = GetSystemMetrics(NotificationArea.SM_CXSMICON);

            SystemTrayIcon context = systemTrayIcon;
            switch (context)
            {
                case SystemTrayIcon.Connected:
                    niState.Icon = Icons.chip_connected_16;
                    Connected = true;
                    break;
                case SystemTrayIcon.NotConnected:
                    niState.Icon = Icons.chip_nc_16;
                    Connected = false;
                    break;
                case SystemTrayIcon.Error:
                    niState.Icon = Icons.chip_error_16;
                    Connected = false;
                    break;
                default:
                    {
                        break;
                    }
            }
        }

        /// <summary>
        /// Must run on the UI thread. The caller NotifyUser makes sure of that. The timeout is
        /// given in milliseconds, so a configured value of 5 becomes 5000.
        /// </summary>
        private void UpdateBalloon(ToolTipIcon icon, string title, string text)
        {
            StaticLog.Log(MessageType.Verbose, "NotifyIcon: ({0}): {1}", icon, text);
            niState.BalloonTipIcon = icon;
            niState.BalloonTipTitle = title;
            niState.BalloonTipText = text;
            // The duration is read from config in seconds on every notice.
            niState.ShowBalloonTip(ConfigReader.GetInt32(ConfigurationKeys.ToolTipDurationInSeconds) * 1000);
        }

        /// <summary>
        /// Unlike the Status and Exit handlers, this one and the cache handler raise their event
        /// with this object as sender and a new EventArgs, not the menu item's arguments.
        /// </summary>
        private void TsmLogOff_Click(object sender, EventArgs e)
        {
            if (LogOff != null)
                LogOff(this, new EventArgs());
        }

        private void TsmCache_Click(object sender, EventArgs e)
        {
            if (CacheCredentials != null)
                CacheCredentials(this, new EventArgs());
        }

        /// <summary>
        /// The menu item's own sender and arguments are passed straight on.
        /// </summary>
        private void TsmStatus_Click(object sender, EventArgs e)
        {

            if (Status != null)
                Status(sender, e);
        }

        private void TsmExit_Click(object sender, EventArgs e)
        {
            if (ApplicationExiting != null)
                ApplicationExiting(sender, e);
        }

        private void NiState_Click(object sender, EventArgs e)
        {
            // The cast is valid because this handler is wired to NotifyIcon.MouseClick, which
            // always passes MouseEventArgs.
            if (Click != null && (e as MouseEventArgs).Button == MouseButtons.Left)
                Click(sender, e);
        }

        /// <summary>
        /// The item is found by its Name "tsmLogOff" from InitializeComponent, so renaming it there
        /// breaks this lookup with a null reference.
        /// </summary>
        public void ShowLogOffMenuItem()
        {
            if (cmsNotificationMenuItems.InvokeRequired)
                cmsNotificationMenuItems.Invoke(new ShowLogOffMenuItemDelegate(ShowLogOffMenuItem));
            else
                cmsNotificationMenuItems.Items["tsmLogOff"].Visible = true;
        }

        /// <summary>
        /// Same lookup as ShowLogOffMenuItem. The constructor calls this on the UI thread, so there
        /// it takes the direct branch.
        /// </summary>
        public void HideLogOffMenuItem()
        {
            if (cmsNotificationMenuItems.InvokeRequired)
                cmsNotificationMenuItems.Invoke(new HideLogOffMenuItemDelegate(HideLogOffMenuItem));
            else
                cmsNotificationMenuItems.Items["tsmLogOff"].Visible = false;
        }

        /// <summary>
        /// The null checks let Dispose run even if InitializeComponent failed partway. The
        /// container disposes the components it owns: the menu strip and the NotifyIcon.
        /// </summary>
        public void Dispose()
        {
            if (tsmStatus != null)
                tsmStatus.Dispose();

            if (tsmSeperator != null)
                tsmSeperator.Dispose();

            if (components != null)
                components.Dispose();

            if (tsmExit != null)
                tsmExit.Dispose();

            if (cmsNotificationMenuItems != null)
                cmsNotificationMenuItems.Dispose();

            if (tsmLogOff != null)
                tsmExit.Dispose();

            if (niState != null)
                niState.Dispose();
            GC.SuppressFinalize(this);
        }

        #region System Tray Behaviours

        private ContextMenuStrip cmsNotificationMenuItems;
        private ToolStripMenuItem tsmStatus;
        private ToolStripSeparator tsmSeperator;
        private ToolStripMenuItem tsmLogOff;
        private ToolStripMenuItem tsmCache;
        /// <summary>
        /// Owns the menu strip and the NotifyIcon, which are both built with this container.
        /// </summary>
        private IContainer components;
        private ToolStripMenuItem tsmExit;
        private NotifyIcon niState;

        /// <summary>
        /// Adds the items in the order Status, separator, Logoff, Exit, between SuspendLayout and
        /// ResumeLayout so layout happens once. The tray icon starts visible with the disconnected
        /// icon from the resources.
        /// </summary>
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            ComponentResourceManager resources = new ComponentResourceManager(typeof(NotificationArea));
            this.cmsNotificationMenuItems = new System.Windows.Forms.ContextMenuStrip(this.components);

            this.tsmLogOff = new System.Windows.Forms.ToolStripMenuItem();
            this.tsmCache = new System.Windows.Forms.ToolStripMenuItem();

            this.tsmExit = new System.Windows.Forms.ToolStripMenuItem();
            this.tsmStatus = new System.Windows.Forms.ToolStripMenuItem();
            this.tsmSeperator = new System.Windows.Forms.ToolStripSeparator();

            this.niState = new System.Windows.Forms.NotifyIcon(this.components);

            this.cmsNotificationMenuItems.SuspendLayout();
            // 
            // cmsNotificationArea
            // 
            this.cmsNotificationMenuItems.Items.AddRange(new System.Windows.Forms.ToolStripItem[] { this.tsmStatus });

            this.tsmStatus.Name = "tsmStatus";
            this.tsmStatus.Size = new System.Drawing.Size(109, 22);
            this.tsmStatus.Text = "Status";
            this.tsmStatus.Click += new System.EventHandler(TsmStatus_Click);

            this.cmsNotificationMenuItems.Items.AddRange(new System.Windows.Forms.ToolStripItem[] { this.tsmSeperator });

            this.tsmSeperator.Name = "tsmSeperator";
            this.tsmSeperator.Size = new System.Drawing.Size(109, 22);
            this.tsmSeperator.Text = "-";
            this.tsmSeperator.Click += new System.EventHandler(TsmLogOff_Click);

            this.cmsNotificationMenuItems.Items.AddRange(new System.Windows.Forms.ToolStripItem[] { this.tsmLogOff, });

            this.cmsNotificationMenuItems.Name = "cmsLogOff";
            this.cmsNotificationMenuItems.Size = new System.Drawing.Size(110, 26);
            this.cmsNotificationMenuItems.Text = "Logoff";

            // tsmLogOff
            this.tsmLogOff.Name = "tsmLogOff";
            this.tsmLogOff.Size = new System.Drawing.Size(109, 22);
            this.tsmLogOff.Text = "Logoff";
            this.tsmLogOff.Click += new System.EventHandler(TsmLogOff_Click);
            this.cmsNotificationMenuItems.Items.AddRange(new System.Windows.Forms.ToolStripItem[] { this.tsmExit });

            this.tsmExit.Name = "tsmExit";
            this.tsmExit.Size = new System.Drawing.Size(109, 22);
            this.tsmExit.Text = "Exit";
            this.tsmExit.Click += new System.EventHandler(TsmExit_Click);
            this.tsmExit.Visible = true;

            this.niState.ContextMenuStrip = this.cmsNotificationMenuItems;
            this.niState.Icon = ((System.Drawing.Icon)(resources.GetObject("disconnected_garradex")));
            this.niState.Visible = true;
            this.niState.MouseClick += new System.Windows.Forms.MouseEventHandler(this.NiState_Click);
            this.cmsNotificationMenuItems.ResumeLayout(false);
        }
        #endregion
    }
}
