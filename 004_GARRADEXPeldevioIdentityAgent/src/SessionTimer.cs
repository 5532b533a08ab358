using System;
using System.Diagnostics;
using System.Threading;
using System.Timers;
using GARRADEX.PeldevioCrossCutter;

namespace GARRADEX.PeldevioIdentityAgent
{
    /// <summary>
    /// Checks on a timer and raises SessionExpired once the time passes the given expiry, stopping
    /// itself first.
    /// </summary>
    class SessionTimer {
        /// <summary>
        /// Timer that ticks every x seconds.
        /// </summary>
        private System.Timers.Timer timer = new System.Timers.Timer();

        /// <summary>
        /// Gets the total interval (in minutes) that a user can sit idle before they are
        /// automatically logged out of the VITAL application.
        /// </summary>
        public TimeSpan SleepInterval
        {
            get
            {
                return ConfigReader.GetTimeSpan(ConfigurationKeys.IdleSleepIntervalInSeconds);
            }
        }

        private DateTime _expiryTime;
        public event EventHandler SessionExpired;

        #region Methods
        /// <summary>
        /// Call once before Start; a second call subscribes the handler again.
        /// </summary>
        public void Initialize() {
            timer.Interval = SleepInterval.Seconds * 1000;
            timer.Elapsed += timer_Elapsed;
        }

        public void Start(DateTime expiryTime)
        {
            this._expiryTime = expiryTime;
            timer.Start();
        }

        void timer_Elapsed(object sender, ElapsedEventArgs e) {
            if (DateTime.UtcNow > _expiryTime) {
                Logger.LogData(TraceEventType.Information, EventId.SessionElapsed, string.Format("Session has expired at : {0}", _expiryTime.ToLocalTime().ToString("F", Constants.DateFormatProvider)));
                timer.Stop();
                if (SessionExpired != null) {
                    // The sender passed on is the inner timer, not this object.
                    SessionExpired(sender, e);
                }
            }
        }

        public void Stop() {
            timer.Stop();
        }
        #endregion
    }
}
