namespace GARRADEX.PeldevioIdentityAgent
{
    using System;
    using GARRADEX.SpineClient;

    /// <summary>
    /// Event data used to indicate that a new role has been selected
    /// </summary>
    public class RoleSelectedEventArgs : EventArgs
    {
        /// <summary>
        /// Set only by the constructor and read-only afterwards.
        /// </summary>
        private JobRole jobRole;

        /// <summary>
        /// Initializes a new instance of the <see cref="RoleSelectedEventArgs"/> class.
        /// </summary>
        /// <param name="jobRole">The new role the user has selected</param>
        public RoleSelectedEventArgs(JobRole jobRole)
        {
            // Stored as given, with no null check, so JobRole can return null.
            this.jobRole = jobRole;
        }

        /// <summary>
        /// Gets the Job Role selected by the user
        /// </summary>
        public JobRole JobRole
        {
            get { return jobRole; }
        }
    }
}
