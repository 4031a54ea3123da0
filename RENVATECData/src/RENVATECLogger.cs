using System;
using NLog;

namespace RENVATEC
{
    /// <summary>
    /// The application's log over NLog: method entry and exit at Trace (the Breeze API's at
    /// Debug), information at Info and errors at Error. Where it goes is NLog's configuration.
    /// </summary>
    public class RENVATECLogger
    {
        private static readonly Logger Log = LogManager.GetLogger("RENVATEC");

        public void LogEnter(string message)
        {
            Log.Trace("Enter " + message);
        }

        public void LogExit(string message)
        {
            Log.Trace("Exit " + message);
        }

        public void LogBreezeAPIEnter(string message)
        {
            Log.Debug("Enter " + message);
        }

        public void LogBreezeAPIExit(string message)
        {
            Log.Debug("Exit " + message);
        }

        public void LogInfo(string message)
        {
            Log.Info(message);
        }

        public void LogError(string message, Exception exception = null)
        {
            Log.Error(exception, message);
        }
    }
}
