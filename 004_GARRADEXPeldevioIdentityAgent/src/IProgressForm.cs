using System;

namespace GARRADEX.PeldevioIdentityAgent
{
    /// <summary>
    /// The progress shown while a PIN is checked and the sign-on service is asked.
    /// </summary>
    public interface IProgressForm : IForm
    {
        event EventHandler UserPressedCancel;

        int Progress { set; }
        bool CancelEnabled { set; }
    }
}
