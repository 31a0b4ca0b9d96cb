/*
 * Appends timestamped lines to daily log files in a Log folder beside the executable, with one
 * file per LogType per day, such as Exception_yyyy-MM-dd.log. The static lock serializes writes
 * from every Tools instance in the process, so lines from different threads are not interleaved.
 */
using System;
using System.IO;
using System.Text;
using System.Threading;

namespace FenleVia
{
    class Tools
    {
        private static readonly ReaderWriterLockSlim WriteLock = new ReaderWriterLockSlim();

        public void WriteLogFile(LogType logType, string format, params object[] args)
        {
            // Returns the folder whether or not it already existed. BaseDirectory ends with a
            // separator, so this resolves to the Log subfolder.
            var directory = Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory + "Log");

            if (directory.Exists == false)
                return;

            var fileName = new StringBuilder();

            // The log type selects the file-name prefix; the date part makes a new file each day.
            switch (logType)
            {
                case LogType.Exception:
                    fileName.AppendFormat("{0}Log\\Exception_{1}.log", AppDomain.CurrentDomain.BaseDirectory,
                        DateTime.Now.ToString("yyyy-MM-dd"));
                    break;
                case LogType.Error:
                    fileName.AppendFormat("{0}Log\\Error_{1}.log", AppDomain.CurrentDomain.BaseDirectory,
                        DateTime.Now.ToString("yyyy-MM-dd"));
                    break;
                case LogType.Normal:
                    fileName.AppendFormat("{0}Log\\Normal_{1}.log", AppDomain.CurrentDomain.BaseDirectory,
                        DateTime.Now.ToString("yyyy-MM-dd"));
                    break;
            }

            try
            {
                // Released in the finally block, even when the write fails.
                WriteLock.EnterWriteLock();

                // FileShare.Read lets other programs read the log while it is being appended.
                using (var writer = new FileStream(fileName.ToString(), FileMode.Append, FileAccess.Write, FileShare.Read))
                using (var streamWriter = new StreamWriter(writer))
                {
                    var sb = new StringBuilder();
                    // Each entry is the local time, four dashes, the formatted text and CRLF. A
                    // caller's format of "{0}\r\n" therefore yields its text followed by two line
                    // breaks.
                    sb.AppendFormat("{0}----{1}\r\n", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"),
                        string.Format(format, args));
                    streamWriter.Write(sb);
                    streamWriter.Flush();
                    streamWriter.Close();
                    writer.Close();
                }
            }
            catch (IOException ex)
            {
                // I/O failures are only printed to the console; other exceptions propagate after
                // the lock is released.
                Console.WriteLine(ex.Message + ex.StackTrace);
            }
            finally
            {
                WriteLock.ExitWriteLock();
            }
        }
    }

    /// <summary>
    /// Chooses which daily file a log entry goes to.
    /// </summary>
    public enum LogType
    {
        Exception,
        Error,
        Normal
    }
}
