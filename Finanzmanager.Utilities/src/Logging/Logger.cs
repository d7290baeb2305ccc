using System;
using System.IO;
using System.Reflection;

namespace Finanzmanager.Utilities.Logging
{
    /// <summary>
    /// Facade over LogWriter; messages above the configured level are dropped by the writer.
    /// </summary>
    public class Logger : IDisposable
    {
        public enum ELogLevel
        {
            /// <summary>
            /// Lower values are more severe; a message is written when its value is no higher than
            /// the configured level.
            /// </summary>
            Error = 0,
            Warning = 1,
            Hint = 2,
            Normal = 3,
            Debug = 4,
            // Names the callers use for the same levels.
            FATAL = Error, error = Error,
            NORMAL = Normal, info = Normal,
            DEBUG = Debug, debug = Debug, MOST = Debug, All = Debug
        }

        public string LogFilePath { get; } = string.Empty;
        /// <summary>
        /// MaxFileSize is in megabytes as text; a value that is not numeric becomes 0, which turns
        /// trimming off.
        /// </summary>
        public Logger(ELogLevel Level, string MaxFileSize, string File)
        {
            if (string.IsNullOrEmpty(File))
            {
                throw new ArgumentException("File is empty");
            }

            // Expands variables in the path, for example %APPDATA%.
            LogFilePath = Environment.ExpandEnvironmentVariables(File);
            this.LogWriter = new LogWriter(LogFilePath, Level, Convert.ToInt32((Utilities.Common.IsNumeric(MaxFileSize)) ? int.Parse(MaxFileSize) : 0));
            LogLevel = Level;
        }
        private LogWriter LogWriter { get; }
        public ELogLevel LogLevel { get; }
        public void WriteLog(string Message, Exception Exc, object ExceptionClass = null, ELogLevel MessageLevel = ELogLevel.Error)
        {
            if (ExceptionClass != null)
            {
                // The frame one above this method gives the caller's method name for the category.
                this.LogWriter.WriteLine(Message, MessageLevel, ExceptionClass.GetType().Name + "|" + new System.Diagnostics.StackFrame(1).GetMethod().Name);
            }
            else
            {
                this.LogWriter.WriteLine(Message, MessageLevel, "No Class");
            }

            if (Exc != null)
            {
                WriteException(Exc);
            }
        }
        public void WriteLog(string Message, ELogLevel MessageLevel = ELogLevel.Normal)
        {
            this.LogWriter.WriteLine(Message, MessageLevel, "");
        }
        public void WriteLog(string Message, string Group, ELogLevel MessageLevel = ELogLevel.Normal)
        {
            this.LogWriter.WriteLine(Message, MessageLevel, Group);
        }
        /// <summary>
        /// Logs each exception in the InnerException chain recursively, always at Error level; an
        /// exception with a blank message has its stack trace skipped.
        /// </summary>
        private void WriteException(Exception Exc)
        {
            if (Exc == null)
            {
                return;
            }

            if (!string.IsNullOrWhiteSpace(Exc.Message))
            {
                this.LogWriter.WriteLine("Message: " + Exc.Message, ELogLevel.Error);
                if (Exc.StackTrace != null)
                {
                    this.LogWriter.WriteLine("StackTrace: " + Exc.StackTrace, ELogLevel.Error);
                }
            }

            if (Exc.InnerException != null)
            {
                WriteException(Exc.InnerException);
            }
        }

        #region IDisposable Support
        private bool disposedValue = false; // Dient zur Erkennung redundanter Aufrufe.

        /// <summary>
        /// Runs from the finalizer too, where it touches LogWriter; LogWriter holds no open handle
        /// between writes.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (this.LogWriter != null)
                {
                    this.LogWriter.Dispose();
                }

                disposedValue = true;
            }
        }

        // Dieser Code wird hinzugefügt, um das Dispose-Muster richtig zu implementieren.
        ~Logger()
        {
            // Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose (bool disposing) Bereinigungscode ein.
            Dispose(false);
        }

        // Dieser Code wird hinzugefügt, um das Dispose-Muster richtig zu implementieren.
        public void Dispose()
        {
            // Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose (bool disposing) Bereinigungscode ein.
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }

}
