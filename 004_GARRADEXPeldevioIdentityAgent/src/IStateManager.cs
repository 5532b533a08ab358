using System;

namespace GARRADEX.PeldevioIdentityAgent
{
    /// <summary>
    /// What Program needs of the state manager: start it, and dispose of it on exit.
    /// </summary>
    public interface IStateManager : IDisposable
    {
        void Start();
    }
}
