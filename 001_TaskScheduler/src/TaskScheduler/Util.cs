using System;
using System.IO;

namespace TaskScheduler
{
    class Util
    {
        public enum LogType
        {
            Exception,
            Error,
            Normal,
            Task
        }

        public static void WriteLogFile(LogType logType, string strLineContent)
        {
            string logDir = AppDomain.CurrentDomain.BaseDirectory + @"Log";
            DirectoryInfo dir = Directory.CreateDirectory(logDir);

            if (!dir.Exists)
                return;

            string logPath = string.Empty;

            switch(logType)
            {
                case LogType.Exception:
                    logPath = AppDomain.CurrentDomain.BaseDirectory + @"Log\Exception.log";
                    break;
                case LogType.Error:
                    logPath = AppDomain.CurrentDomain.BaseDirectory + @"Log\Error.log";
                    break;
                case LogType.Normal:
                    logPath = AppDomain.CurrentDomain.BaseDirectory + @"Log\Normal.log";
                    break;
                case LogType.Task:
                    logPath = AppDomain.CurrentDomain.BaseDirectory + @"Log\Task.log";
                    break;
            }

            string dateTime = DateTime.Now.ToString();//年月日 时分秒

            try
            {
                FileStream stream = new FileStream(logPath, FileMode.Append, FileAccess.Write, FileShare.Write);
                StreamWriter write = new StreamWriter(stream);
                write.Write(dateTime + "  " + strLineContent);
                write.Write(Environment.NewLine);
                write.Flush();//清理缓存区
                write.Close();
                stream.Close();
            }
            catch (IOException e)
            {
                Console.WriteLine(e.Message);
            }
        }
    }
}
