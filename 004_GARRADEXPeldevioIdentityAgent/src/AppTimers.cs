using System;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Timers;
using Microsoft.Win32;
using GARRADEX.PeldevioCrossCutter;
using Timer = System.Timers.Timer;

namespace GARRADEX.PeldevioIdentityAgent
{
  /// <summary>
  /// Timer that checks if the application is idle for the specified period and notifies the listeners
  /// </summary>
  public class AppTimers : IDisposable
  {
    private Timer timer;
    
    /// <summary>
    /// The idle time (in seconds) after which the idle period is over
    /// </summary>
    public int IdleWaitPeriod { get; set; }

    /// <summary>
    /// The interval between idle checks
    /// </summary>
    public TimeSpan IdleSleepInterval { get; set; }

    /// <summary>
    /// Event raised when the Idle Time period has passed
    /// </summary>
    public event EventHandler IdlePeriodOver;

    /// <summary>
    /// Event raised the timer has stopped being executed
    /// </summary>
    public event EventHandler TimerStopped;

    /// <summary>
    /// Event rasied when the Idle state of the application changes
    /// </summary>
    public event IdleStateChangedEventHandler IdleStateChanged;

    /// <summary>
    /// Indicates whether the timer has started
    /// </summary>
    public bool IsRunning
    {
      // True from the first Start until Dispose, including after Stop or after the idle period
      // stops the timer.
      get { return this.timer != null; }
    }

    /// <summary>
    /// Reads the idle period and the idle check interval from the configuration
    /// </summary>
    public AppTimers()
    {
      this.IdleWaitPeriod = ConfigReader.GetInt32(ConfigurationKeys.IdleWaitPeriodInSeconds);
      this.IdleSleepInterval = ConfigReader.GetTimeSpan(ConfigurationKeys.IdleSleepIntervalInSeconds);
    }

    /// <summary>
    /// Starts the timer
    /// </summary>
    public void Start()
    {
      this.timer = new Timer();
      this.timer.Elapsed += this.Timer_Elapsed;
      // System.Timers.Timer rejects a zero or negative interval, so IdleSleepIntervalInSeconds
      // must be positive.
      this.timer.Interval = this.IdleSleepInterval.TotalMilliseconds;
      this.timer.Enabled = true;

      this.timer.Start();
    }

    /// <summary>
    /// Stops the timer
    /// </summary>
    public void Stop()
    {
      if (this.timer != null)
        this.timer.Stop();

      // TimerStopped is raised only if Start has created a timer.
      if (this.TimerStopped != null && this.timer != null)
      {
        EventArgs eventArgs = new EventArgs();
        this.TimerStopped(this, eventArgs);        
      }
    }

    /// <summary>
    /// Resets the timer or Starts it if not already started
    /// </summary>
    public void ReStart()
    {
      // The first call creates and starts the timer; later calls start it again if the idle
      // period stopped it.
      if (this.timer == null)
      {
        this.Start();
        return;
      }

      this.timerIntervals = 0;
      this.timer.Start();
    }   

    /// <summary>
    /// Checks to see if the user is Idle
    /// </summary>
    private void Timer_Elapsed(object sender, ElapsedEventArgs e)
    {
      // System.Timers.Timer raises Elapsed on a thread pool thread, so these events arrive off the
      // UI thread.
      int idleTime = AppTimers.IdleTime;

      this.CheckForInactivity(idleTime);
      this.SetUserInactiveState(idleTime);
    }

    private void SetUserInactiveState(int idleTime)
    {
      // Idle means more than 1 whole second since input. 1999 ms truncates to 1 and counts as
      // active; 2000 ms counts as idle.
      if (idleTime > 1)
      {
        if (this.isIdle == false)
        {
          this.UpdateIdleState(true);
        }
      }
      else
      {
        if (this.isIdle == true)
        {
          this.UpdateIdleState(false);
        }
      }
    }

    private void UpdateIdleState(bool newState)
    {
      this.isIdle = newState;

      if (this.IdleStateChanged != null)
      {
        const string message = "The system idle has changing the idle state to {0}";
        Logger.LogData(TraceEventType.Information, EventId.IdleTimeElapsed, string.Format(message, newState));

        this.IdleStateChanged(this, new IdleStateChangedEventArgs(this.isIdle));
      }
    }

    private void CheckForInactivity(int idleTime)
    {
      if (idleTime > this.IdleWaitPeriod && this.IdlePeriodOver != null)
      {
        const string message = "The system has been idle for {0} seconds";
        Logger.LogData(TraceEventType.Information, EventId.IdleTimeElapsed, string.Format(message, idleTime));

        // Stopped before raising, so later ticks do not raise the event again. With IdleWaitPeriod
        // 300, it fires on the first tick at 301 seconds or more.
        this.timer.Stop();

        EventArgs eventArgs = new EventArgs();
        this.IdlePeriodOver(this, eventArgs);
      }
    }

    /// <summary>
    /// Stops the timer if it has been started
    /// </summary>
    public void Dispose()
    {
      if (this.timer != null)
      {
        this.timer.Dispose();
        this.timer = null;
      }
    }

    #region C# Idle System int, code
    //Struct we'll need to encapsulate partial system in and out info
    internal struct LASTINPUTINFO
    {
      public uint Size;
      public uint Time;
    }

    private int timerIntervals;
    private bool isIdle;

    [DllImport("User32.dll")]
    static extern bool GetLastInputInfo(ref LASTINPUTINFO plii);    

    public delegate void IdleStateChangedEventHandler(object sender, IdleStateChangedEventArgs e);

    /// <summary>
    /// Whole seconds since the last input in the session. Returns 0, read as active, when the call
    /// fails. The tick subtraction wraps in the default unchecked context, so the difference stays
    /// correct across tick counter rollover.
    /// </summary>
    public static int IdleTime
    {
      get
      {
        //Variables
        LASTINPUTINFO lastPress = new LASTINPUTINFO();
        //structure size
        lastPress.Size = (uint)Marshal.SizeOf(lastPress);

        //set last press to 0
        lastPress.Time = 0;
        //Get the last input time through the API
        if (GetLastInputInfo(ref lastPress) == true)
        {
          //Since lastPress returns in milliseconds we have to divide by 1000 for seconds
          int idle = (Environment.TickCount - (int)lastPress.Time) / 1000;
          return idle;
        }
        else
        {
          return 0;
        }
      }
    }
    #endregion
  }
}
