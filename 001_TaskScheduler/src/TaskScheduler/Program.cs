using System;

using Evdenex;

namespace TaskScheduler
{
    class Program
    {
        static void Main(string[] args)
        {
            if (args.Length != 1)
                return;

            bool isAdd = false;

            try
            {
                isAdd = bool.Parse(args[0]);
            }
            catch (Exception ex)
            {
                Util.WriteLogFile(Util.LogType.Exception, ex.Message + ex.StackTrace);
                return;
            }

            CreateClientPlatformScheduler(isAdd);
            CreateAutoUpdaterScheduler(isAdd);
            CreateClientAgentScheduler(isAdd);
        }

        private static void CreateAutoUpdaterScheduler(bool bAdd)
        {
            string creator = "Evdenex";
            string taskName = "EvdenexRemoteClientAutoUpdater";
            string exePath = AppDomain.CurrentDomain.BaseDirectory + "EvdenexRemoteClientAutoUpdater.exe"; //task fullname;
            string interval = "PT30M";   //任务间隔,PnYnMnDTnHnMnS格式，如"PT30M"表示为30分钟
            string startBoundary = "2019-05-22T10:17:25";  // 任务触发时间的开始边界；
            string desc = "请确保使用最新版本的 Evdenex 产品配套软件，如果停用或中断此任务，则您的 Evdenex 软件就无法及时更新，这意味着无法使用 Evdenex 软件的最新功能。"; //描述信息；

            try
            {
                if (bAdd)
                {
                    _TASK_STATE taskState = EvdenexTaskScheduler.CreateTaskScheduler(creator, taskName, exePath, interval, startBoundary, desc, true);
                    if (taskState == _TASK_STATE.TASK_STATE_RUNNING)
                    {
                        Util.WriteLogFile(Util.LogType.Task, taskName + " is success!");
                    }
                    else
                    {
                        Util.WriteLogFile(Util.LogType.Task, taskName + " is fail!");
                    }
                }
                else
                {
                    EvdenexTaskScheduler.DeleteTask(taskName);
                }
            }
            catch(Exception ex)
            {
                Util.WriteLogFile(Util.LogType.Task, ex.Message + ex.StackTrace);
            }
        }

        private static void CreateClientPlatformScheduler(bool bAdd)
        {
            string creator = "Evdenex";
            string taskName = "FenleVia";
            string exePath = AppDomain.CurrentDomain.BaseDirectory + "FenleVia.exe"; //task fullname;
            string interval = "PT1M";   //任务间隔,PnYnMnDTnHnMnS格式，如"PT30M"表示为30分钟
            string startBoundary = "2019-05-22T10:17:25";  // 任务触发时间的开始边界；
            string desc = "请确保使用最新版本的 Evdenex 产品配套软件，如果停用或中断此任务，则您的 Evdenex 软件就无法及时更新，这意味着无法使用 Evdenex 软件的最新功能。"; //描述信息；

            if (bAdd)
            {
                _TASK_STATE taskState = EvdenexTaskScheduler.CreateTaskScheduler(creator, taskName, exePath, interval, startBoundary, desc);
                if (taskState == _TASK_STATE.TASK_STATE_RUNNING)
                {
                    Util.WriteLogFile(Util.LogType.Task, taskName + " is success!");
                }
                else
                {
                    Util.WriteLogFile(Util.LogType.Task, taskName + " is fail!");
                }
            }
            else
            {
                EvdenexTaskScheduler.DeleteTask(taskName);
            }
        }

        private static void CreateClientAgentScheduler(bool bAdd)
        {
            string creator = "Evdenex";
            string taskName = "EvdenexCloudAgent";
            string exePath = AppDomain.CurrentDomain.BaseDirectory + "EvdenexCloudAgent.exe"; //task fullname;
            string interval = "PT1M";   //任务间隔,PnYnMnDTnHnMnS格式，如"PT30M"表示为30分钟
            string startBoundary = "2019-05-22T10:17:25";  // 任务触发时间的开始边界；
            string desc = "请确保使用最新版本的 Evdenex 产品配套软件，如果停用或中断此任务，则您的 Evdenex 软件就无法及时更新，这意味着无法使用 Evdenex 软件的最新功能。"; //描述信息；

            Util.WriteLogFile(Util.LogType.Task,
                (bAdd ? "Add" : "Delete") + "task " + taskName + " error: ");

            if (bAdd)
            {
                _TASK_STATE taskState = EvdenexTaskScheduler.CreateTaskScheduler(creator, taskName, exePath, interval, startBoundary, desc, "rev");
                if (taskState == _TASK_STATE.TASK_STATE_RUNNING)
                {
                    Util.WriteLogFile(Util.LogType.Task, taskName + " is success!");
                }
                else
                {
                    Util.WriteLogFile(Util.LogType.Task, taskName + " is fail!");
                }
            }
            else
            {
                EvdenexTaskScheduler.DeleteTask(taskName);
            }
        }

    }
}
