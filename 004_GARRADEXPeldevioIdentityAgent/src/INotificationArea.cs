using System;
using System.Windows.Forms;

namespace GARRADEX.PeldevioIdentityAgent
{
    /// <summary>
    /// The tray icon and its menu as StateManager uses them.
    /// </summary>
    public interface INotificationArea : IDisposable
    {
        event EventHandler CacheCredentials;
        event EventHandler LogOff;
        event EventHandler Click;
        event EventHandler ApplicationExiting;
        event EventHandler Status;

        void NotifyUser(ToolTipIcon icon, string title, string description);
        void SetIconState(SystemTrayIcon systemTrayIcon);
        void ShowLogOffMenuItem();
        void HideLogOffMenuItem();
    }
}
