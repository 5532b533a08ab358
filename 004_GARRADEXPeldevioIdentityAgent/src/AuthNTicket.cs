/*
 * Plain data holder for a sign-in ticket: its encrypted bytes and expiry time, plus the code and
 * message of the last error.
 */
using System;
using GARRADEX.TicketAPI;

#region using
#endregion

namespace GARRADEX.PeldevioIdentityAgent
{
  public class AuthNTicket
  {
    #region Properties
    public byte[] Ticket { get; set; }

    public ResultCode LastError { get; set; }

    public string LastErrorMessage { get; set; }

    public DateTime ExpiryTime { get; set; }
    #endregion

    #region Public Methods
    #endregion

    #region Private Methods
    #endregion
  }
}
