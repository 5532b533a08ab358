using System;
using System.Globalization;

namespace GARRADEX.PeldevioCrossCutter
{
    /// <summary>
    /// Constants
    /// </summary>
    public class Constants
    {
        /// <summary>
        /// Date time display string "F".
        /// </summary>
        public const string DateTimeDisplayString = "F";
        /// <summary>
        /// Error id when none exists
        /// </summary>
        internal const int NoEventSourceErrorId = 65535;

        /// <summary>
        /// Gets the date format provider.
        /// </summary>
        /// <value>The date format provider.</value>
        public static IFormatProvider DateFormatProvider
        {
            // Builds a new en-GB format object on each call. The false argument ignores user
            // overrides, so formatting is the same on every machine.
            get { return new CultureInfo("en-GB", false).DateTimeFormat; }
        }

        /// <summary>
        /// Gets the user not logged in error id
        /// </summary>
        public static int UserNotLoggedInErrorId
        {
            // Sits just below NoEventSourceErrorId (65535).
            get { return 65534; }
        }
    }
}
