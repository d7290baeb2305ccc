/*
 * Appends formatted log lines to a text file, one file rewrite per line. WriteLine filters by
 * level, splits a message into lines, and prefixes the first line with a level tag and the rest
 * with blanks. WriteLineToFile then opens the file, reads every non-empty line back into a shared
 * buffer, drops the oldest lines when the file exceeds the size limit, truncates the file, and
 * writes the buffer plus the new timestamped line. Each write opens and closes the file itself and
 * swallows any exception.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;

namespace Finanzmanager.Utilities.Logging
{
    internal class LogWriter : IDisposable
    {
        FileStream _FileStream = null;
        StreamWriter _StreamWriter = null;
        /// <summary>
        /// Reused across writes and cleared before each read-back, so it holds the whole file only
        /// during one WriteLineToFile call.
        /// </summary>
        StringBuilder _FileContent = new StringBuilder();
        private string Logfile { get; } = string.Empty;
        /// <summary>
        /// A message is written only if its level value is at most this one: Normal (3) keeps Error
        /// through Normal and drops Debug (4).
        /// </summary>
        private Logger.ELogLevel ToWriteLogLevel { get; } = Logger.ELogLevel.Normal;

        public LogWriter(string Logfile, Logger.ELogLevel LogLevel, int MaxFileSize)
        {            
            try
            {
                this.Logfile = Logfile;
                this.MaxFileSize = MaxFileSize;
                this.ToWriteLogLevel = LogLevel;
            }
            catch (Exception)
            { 
            }
        }

        /// <summary>
        /// Size limit in megabytes; 0 or less turns trimming off.
        /// </summary>
        private int MaxFileSize { get; } //MB

        #region WriteLine
        public void WriteLine(string Message, Logger.ELogLevel iLogLevel)
        {
            WriteLine(Message, iLogLevel, string.Empty);
        }
        public void WriteLine(string Message, Logger.ELogLevel Level, string Category)
        {
            if (string.IsNullOrEmpty(Message))
                return;

            if ((int)this.ToWriteLogLevel < (int)Level)
                return;

            // All three line-break styles are split, so a message with two lines becomes two log
            // lines, and an empty piece still produces a line.
            var lLines = Message.Split(new[] { "\r\n", "\r", "\n" }, StringSplitOptions.None).ToList();

            for (int i = 0; i < lLines.Count; i++)
            {
                if (lLines[i].Contains(Environment.NewLine))
                {
                    lLines[i] = lLines[i].Replace(Environment.NewLine, "");
                }

                // Continuation lines get blanks in place of the level tag and the timestamp, so
                // they line up under the first line.
                if (i > 0)
                {
                    WriteLineToFile(string.Format("           {0}  {1}", Category, lLines[i]), false, true);
                    continue;
                }

                switch (Level)
                {
                    case Logger.ELogLevel.Normal:
                        WriteLineToFile(string.Format("           {0}  {1}", Category, lLines[i]));
                        break;
                    case Logger.ELogLevel.Hint:
                        WriteLineToFile(string.Format("  HINT     {0}  {1}", Category, lLines[i]));
                        break;
                    case Logger.ELogLevel.Warning:
                        WriteLineToFile(string.Format("  WARNING  {0}  {1}", Category, lLines[i]));
                        break;
                    case Logger.ELogLevel.Error:
                        WriteLineToFile(string.Format("  ERROR    {0}  {1}", Category, lLines[i]));
                        break;
                    case Logger.ELogLevel.Debug:
                        WriteLineToFile(string.Format("  DEBUG    {0}  {1}", Category, lLines[i]));
                        break;
                }
            }
        }
        private void WriteLineToFile(string Line, bool ShortTimestamp = false, bool NoTimestamp = false)
        {
            try
            {
                // OpenOrCreate with FileShare.Read lets other processes read the log while it is
                // being rewritten, but not write to it.
                _FileStream = new FileStream(Logfile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.Read);
                _StreamWriter = new StreamWriter(_FileStream, Encoding.Default);

                _FileStream.Seek(0, SeekOrigin.Begin); // Reset Cursor to Beginning.

                // Check if LogFile is to big.
                if (File.Exists(_FileStream.Name))
                {
                    int MaxLinesToSkip = 0;                 // Helps only reading a maximum of LinesToSkip

                    // Over the limit, as many old lines are skipped as the new entry has lines;
                    // WriteLine passes single lines, so one oldest line is dropped per write.
                    if (MaxFileSize > 0 && IsFileGreaterThan(_FileStream.Name, MaxFileSize))
                    {
                        MaxLinesToSkip = Convert.ToInt32(Line.Split(new[] { Environment.NewLine }, StringSplitOptions.None).Count());
                    }

                    StreamReader lStreamReader = new StreamReader(_FileStream, Encoding.Default);
                    _FileContent.Clear();
                    while (!lStreamReader.EndOfStream)
                    {
                        string lFileLine = lStreamReader.ReadLine();
                        // Empty lines are dropped during read-back, while skipped lines are
                        // counted whether or not they are empty.
                        if (!string.IsNullOrEmpty(lFileLine) && MaxLinesToSkip <= 0)
                        {
                            _FileContent.AppendLine(lFileLine);
                        }

                        if (MaxLinesToSkip > 0)
                        {
                            MaxLinesToSkip--;
                        }
                    }
                }

                // The file is emptied and rewritten from the buffer, which is why the whole
                // content had to be read first.
                _FileStream.SetLength(0);
                string TimeStamp = GetTimeStamp(ShortTimestamp);
                if (NoTimestamp)
                {
                    // Every character of the timestamp becomes a space, which keeps the column
                    // width of timestamped lines.
                    TimeStamp = System.Text.RegularExpressions.Regex.Replace(TimeStamp, ".", " ");
                }

                var lLine = string.Format("{0}  {1}", TimeStamp, Line);
                _FileContent.AppendLine(lLine);

                _StreamWriter.Write(_FileContent.ToString());
                _StreamWriter.Flush();

                _StreamWriter.Close();
                _FileStream.Close();
            }
            catch (Exception)
            {
            }
        }
        #endregion

        private string GetTimeStamp(bool ConvertToShortTime)
        {
            return GetTimeStamp(DateTime.Now, ConvertToShortTime);
        }
        private string GetTimeStamp(DateTime DateToConvert)
        {
            return GetTimeStamp(DateToConvert, false);
        }
        /// <summary>
        /// The short form is time only; the long form adds the date and appends milliseconds after
        /// a colon.
        /// </summary>
        private string GetTimeStamp(DateTime DateToConvert, bool ConvertToShortTime)
        {
            if (ConvertToShortTime)
            {
                return DateToConvert.ToString("HH:mm:ss");
            }
            else
            {
                return DateToConvert.ToString("yyyy-MM-dd HH:mm:ss:fff");
            }
        }
        private bool IsFileGreaterThan(string Logfile, int MaxFileSize)
        {
            if (!File.Exists(Logfile))
                return false;

            // The length is divided as a long before the cast, so only whole megabytes count: with
            // a limit of 2, a 2.9 MB file reads as 2 and is not greater, while a 3.0 MB file is.
            if (System.Math.Round((double)(new FileInfo(Logfile).Length / 1024 / 1024), 4) > MaxFileSize)
            {
                return true;
            }
            return false;
        }

        #region IDisposable Support
        private bool disposedValue = false; // Dient zur Erkennung redundanter Aufrufe.

        /// <summary>
        /// No resources are held between writes, so disposal only sets the flag.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                disposedValue = true;
            }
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
