using System;
using System.Collections.Generic;
using GARRADEX.SpineClient;

namespace GARRADEX.PeldevioIdentityAgent
{
    /// <summary>
    /// The role choice shown when the sign-on service returns more than one role.
    /// </summary>
    public interface ISelectRoleForm : IForm
    {
        event EventHandler Cancelled;

        List<JobRole> RolesList { set; }
        AuthenticationBackgroundWorker AuthenticationWorker { set; }
        string UserName { set; }
    }
}
