// Stand-in for the SignLog library (its ErrorLog), which can't be had here: appends one titled
// entry to a log file, in the layout of GarbeVik's mdErrorLog.
using System;
using System.IO;

namespace SignLog
{
    public static class ErrorLog
    {
        public static void WriteToErrorLog(string logFile, string message, string stackTrace, string title)
        {
            try
            {
                File.AppendAllText(logFile, "#Title: " + title + Environment.NewLine
                    + "#Message: " + message + Environment.NewLine
                    + "#StackTrace: " + stackTrace + Environment.NewLine
                    + "#Date/Time: " + DateTime.Now + Environment.NewLine
                    + "================================================" + Environment.NewLine);
            }
            catch (Exception)
            {
                // Logging never throws to its caller.
            }
        }
    }
}
