using System;
using System.IO;

using orAspWebRoot.Tcl;



// Logger for Server side code for orAspWebRoot.
namespace orAspWebRoot.Tcl
{
    public class Logger
    {
        private static FileStream mLogFile = null;
        public static Logger.LogSeverity mConfiguredLogLevel = Logger.LogSeverity.Critical;
        public enum LogSeverity
        {
            Critical = 0,
            Important,
            Regular,
            Trivial
        }

        static private string[] mLogSeverityString = new string[] {
			"Critical",
			"Important",
			"Regular",
			"Trivial"
};
        // Requests log from many threads at once, and all write to the one file.
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        public static void Log(Logger.LogSeverity lSeverity, string lLog)
        {
            // If this is the first time we're getting hit, then create 
            // and open the log file for this instance of the server.
            // Append mode is not working, so create a new file for every instance.
            if (mLogFile == null)
            {
                string strLogFile = Global.mLogDir + "/orserverlog.txt";
                mLogFile = new FileStream(strLogFile, FileMode.Create);

                mConfiguredLogLevel = (Logger.LogSeverity)Convert.ToInt32(Global.mConfiguredLogLevel);
            }

            if (lSeverity > mConfiguredLogLevel)
                return;

            // if we have an open log file, write the log to it.
            if (mLogFile != null)
            {
                StreamWriter sw = new StreamWriter(mLogFile);
                sw.WriteLine("[" + mLogSeverityString[(int)lSeverity] + "] orAspWebRoot: " + lLog);

                // Save the file to disk immediately
                sw.Flush();
                mLogFile.Flush();
            }
        }

    }
}
