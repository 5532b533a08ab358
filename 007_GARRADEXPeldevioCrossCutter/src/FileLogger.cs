using System;
using System.IO;
using System.Reflection;
using System.Threading;


namespace GARRADEX.PeldevioCrossCutter
{
    /// <summary>
    /// Simple file logger
    /// </summary>
    public class FileLogger
    {
        string logpath;
        int reqdloglevel;
        /// <summary>
        /// Default wrap size in KB. Logging overrides it with its own value.
        /// </summary>
        int maxLogSizeKB = 1024;
        bool clearingLog = false;
        string secondaryPrefix = string.Empty;

        /// <summary>
        /// Default path is the calling assembly's file path plus ".log", e.g. "Agent.dll.log"
        /// beside the DLL.
        /// </summary>
        public FileLogger()
        {
            //Set a basic default path
            LogPath = Assembly.GetCallingAssembly().Location + ".log";
        }

        /// <summary>
        /// Path to the log file
        /// </summary>
        public string LogPath
        {
            get { return logpath; }
            set
            {
                // The folder is created as soon as the path is set. A bare file name gives an
                // empty directory name, which CreateDirectory rejects with an exception.
                logpath = value;
                if (!Directory.Exists(Path.GetDirectoryName(logpath)))
                {
                    Directory.CreateDirectory(Path.GetDirectoryName(logpath));
                }
            }
        }

        /// <summary>
        /// The minimum level of detail required before a message is output
        /// </summary>
        public int RequiredLoggingLevel
        {
            get { return reqdloglevel; }
            set { reqdloglevel = value; }
        }

        public int MaximumLogFileSizeKB
        {
            get { return maxLogSizeKB; }
            set { maxLogSizeKB = value; }
        }

        /// <summary>
        /// Text to appear at the startof each log entry - e.g. can be used to set thread ID, user session, etc.
        /// </summary>
        public string SecondaryPrefix
        {
            get { return secondaryPrefix; }
            set { secondaryPrefix = value; }
        }

        /// <summary>
        /// Log some text to the log file at the specified log level and with the specified required logging level
        /// </summary>
        /// <param name="logText">The message to log</param>
        /// <param name="msgDetailLevel">The importance level of the message (Higher numbers for great importance)</param>
        /// <param name="reqdDetailLevel">The minimum to output (Higher numbers for less importance)</param>
        public static void Log(string logText, int msgDetailLevel, int reqdDetailLevel, string logFile)
        {
            // Sets the fields directly, so the folder is not created and the wrap size stays at
            // the 1024 KB default.
            FileLogger fl = new FileLogger();
            fl.logpath = logFile;
            fl.reqdloglevel = reqdDetailLevel;
            fl.Log(logText, msgDetailLevel);
        }

        /// <summary>
        /// Log some text to the log file using the reqd loglevel details
        /// </summary>
        /// <param name="logText">Text to output</param>
        /// <param name="msgDetailLevel">Level of importance of this message</param>
        public void Log(string logText, int msgDetailLevel)
        {
            // Level and path are copied once, so a concurrent property change takes effect only on
            // the next call.
            int lld = reqdloglevel;
            string lp = logpath;
            int retries = 0;
            int removeLogRetries = 0;
            if (clearingLog)
            {
                Thread.Sleep(3000);
            }
            while (true)
            {
                TextWriter tw = TextWriter.Null;
                try
                {
                    //Move the log aside if it is too big
                    if (File.Exists(lp))
                    {
                        FileInfo fi = new FileInfo(lp);

                        // The limit is in KB, e.g. 4096 KB is 4,194,304 bytes. The check runs
                        // before writing, so the file can end up one row over the limit.
                        if (fi.Length > (maxLogSizeKB * 1024))
                        {
                            // Keeps one earlier generation: the current file becomes ".old",
                            // replacing any previous ".old". A locked file is retried 50 times, 50
                            // ms apart (about 2.5 s). After that the row is appended to the
                            // oversized file.
                            while (true)
                            {
                                try
                                {
                                    //clear the cached file (delete if it exists)
                                    if (File.Exists(lp + ".old"))
                                    {
                                        File.Delete(lp + ".old");
                                    }
                                    File.Move(lp, lp + ".old");
                                    break;
                                }
                                catch (Exception ex)
                                {
                                    if (removeLogRetries < 50)
                                    {
                                        Thread.Sleep(50);
                                        removeLogRetries++;
                                        continue ;
                                    }
                                    Console.WriteLine("Couldn't remove old log file");
                                    Console.WriteLine(ex.Message);
                                    break;
                                }
                            }
                            
                        }
                    }

                    //Write the message, if correct detail level
                    if (lld >= msgDetailLevel)
                    {
                        // The file is opened and closed for every row, so other instances and
                        // processes can append between writes.
                        tw = TextWriter.Synchronized(File.AppendText(lp));
                        // Row layout is "<date> <time>.<ms>:<prefix><text>", with milliseconds
                        // padded to three digits (7 becomes "007"). Date and time use the current
                        // culture.
                        string row = string.Format("{0} {1}.{2}{3}{4} {5}", DateTime.Now.ToShortDateString(), DateTime.Now.ToLongTimeString(), DateTime.Now.Millisecond.ToString("000"), ":", secondaryPrefix, logText);
                        tw.WriteLine(row);
                        Console.WriteLine(row);

                        tw.Flush();
                    }
                }
                catch (IOException ex)
                {
                    //Unable to write to the file - this is not critical, no need for feedback to the user / app
                    if (retries < 50)
                    {
                        // Only IOException is retried, up to 50 times at 50 ms. Each retry repeats
                        // the size check. Other exceptions reach the caller after the finally
                        // block closes the writer.
                        Thread.Sleep(50);
                        retries++;
                        continue;
                    }
                    Console.WriteLine("Error writing log: " + ex.Message);
                    Console.WriteLine("Log text: " + logText);
                }
                finally
                {
                    if (tw != null)
                    {
                        //always close the file, so other instances can write to it
                        tw.Close();
                    }
                }
                break;
            }
        }

        /// <summary>
        /// Log some text to a specified file stream
        /// </summary>
        /// <param name="logtext">Text to log</param>
        /// <param name="logfile">The file to log into</param>
        public void Log(string logtext, string logfile)
        {
            // Level 0 with a required level of 0, so the text is always written, to the given file
            // rather than LogPath.
            Log(logtext, 0, 0, logfile);
        }

    }
}
