using System;
using System.Windows.Forms;

namespace GARRADEX.PeldevioIdentityAgent
{
    /// <summary>
    /// The parts of a form that StateManager calls, so a form can be replaced in tests.
    /// </summary>
    public interface IForm : IDisposable
    {
        IntPtr Handle { get; }
        bool IsHandleCreated { get; }
        void Show();
        void Hide();
        void Close();
        DialogResult ShowDialog();
        object Invoke(Delegate method);
    }
}
