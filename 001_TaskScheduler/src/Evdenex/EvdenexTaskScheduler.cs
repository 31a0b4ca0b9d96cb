using System;
using TaskScheduler;

namespace Evdenex
{
    class EvdenexTaskScheduler
    {
        /// <summary>
        /// 删除计划任务
        /// </summary>
        public static void DeleteTask(string taskName)
        {
            try
            {
                TaskSchedulerClass taskScheduler = new TaskSchedulerClass();
                taskScheduler.Connect(null, null, null, null);
                ITaskFolder folder = taskScheduler.GetFolder(@"\");
                folder.DeleteTask(taskName, 0);
                TaskScheduler.Util.WriteLogFile(TaskScheduler.Util.LogType.Task, "Delete " + taskName + " is success!");
            }
            catch (Exception ex)
            {
                TaskScheduler.Util.WriteLogFile(TaskScheduler.Util.LogType.Task,"Delete fail: " + taskName + ex.Message + ex.StackTrace);
            }
        }

        /// <summary>
        /// 获取所有任务列表
        /// </summary>
        public static IRegisteredTaskCollection GetAllTasks()
        {
            TaskSchedulerClass taskScheduler = new TaskSchedulerClass();
            taskScheduler.Connect(null, null, null, null);
            ITaskFolder folder = taskScheduler.GetFolder(@"\");
            return folder.GetTasks(1);
        }

        /// <summary>
        /// 任务是否存在
        /// </summary>
        /// <param name="taskName">任务名称</param>
        public static bool IsExists(string taskName)
        {
            bool exists = false;
            IRegisteredTaskCollection registeredTaskCollection = EvdenexTaskScheduler.GetAllTasks();
            for (int i = 1; i <= registeredTaskCollection.Count; i++)
            {
                if (registeredTaskCollection[i].Name.Equals(taskName))
                {
                    exists = true;
                    break;
                }
            }

            return exists;
        }
        
        public static _TASK_STATE CreateTaskScheduler(string creator, string taskName, string path,
            string interval, string startBoundary, string description, bool setTime=false)
        {
            try
            {
                if (IsExists(taskName))
                {
                    EvdenexTaskScheduler.DeleteTask(taskName);
                }
                
                TaskSchedulerClass taskScheduler = new TaskSchedulerClass();
                taskScheduler.Connect(null, null, null, null);
                ITaskFolder folder = taskScheduler.GetFolder(@"\");
                ITaskDefinition taskDefinition = taskScheduler.NewTask(0);
                taskDefinition.RegistrationInfo.Author = creator;     //功能创建者；
                taskDefinition.RegistrationInfo.Description = description;
                taskDefinition.Principal.RunLevel = _TASK_RUNLEVEL.TASK_RUNLEVEL_HIGHEST;

                if (setTime)
                {
                    ITimeTrigger tgr = (ITimeTrigger)taskDefinition.Triggers.Create(_TASK_TRIGGER_TYPE2.TASK_TRIGGER_TIME);
                    tgr.Repetition.Interval = interval;    // PnYnMnDTnHnMnS格式，如"PT30M"表示为30分钟
                    tgr.StartBoundary = startBoundary;   // yyyy-MM-ddTHH:mm:ss格式，如"2017-01-01T12:00:00"表示为2017年1月1日 12:00:00
                }
                else
                {
                    taskDefinition.Triggers.Create(_TASK_TRIGGER_TYPE2.TASK_TRIGGER_LOGON);
                }

                IExecAction action = (IExecAction)taskDefinition.Actions.Create(_TASK_ACTION_TYPE.TASK_ACTION_EXEC);
                action.Path = "\"" + path + "\"";
                action.Arguments = "System";

                taskDefinition.Settings.ExecutionTimeLimit = "PT0S";   // 没有限制
                taskDefinition.Settings.DisallowStartIfOnBatteries = false;  // 使用电池模式时也运行
                taskDefinition.Settings.RunOnlyIfIdle = false;    // 不管计算机是否闲置
                taskDefinition.Settings.RunOnlyIfNetworkAvailable = setTime;

                IRegisteredTask regTask = folder.RegisterTaskDefinition(taskName, taskDefinition, (int)_TASK_CREATION.TASK_CREATE_OR_UPDATE, null, null, _TASK_LOGON_TYPE.TASK_LOGON_GROUP, "");

                IRunningTask runTask = regTask.Run(null);

                return runTask.State;
            }
            catch (Exception ex)
            {
                TaskScheduler.Util.WriteLogFile(TaskScheduler.Util.LogType.Exception, ex.Message + ex.StackTrace);
            }

            return _TASK_STATE.TASK_STATE_UNKNOWN;
        }

        public static _TASK_STATE CreateTaskScheduler(string creator, string taskName, string path, 
            string interval, string startBoundary, string description, string rev)
        {
            try
            {
                if (IsExists(taskName))
                {
                    EvdenexTaskScheduler.DeleteTask(taskName);
                }
                
                TaskSchedulerClass taskScheduler = new TaskSchedulerClass();
                taskScheduler.Connect(null, null, null, null);
                ITaskFolder folder = taskScheduler.GetFolder(@"\");
                ITaskDefinition taskDefinition = taskScheduler.NewTask(0);
                taskDefinition.RegistrationInfo.Author = creator;     //功能创建者；
                taskDefinition.RegistrationInfo.Description = description;
                taskDefinition.Principal.RunLevel = _TASK_RUNLEVEL.TASK_RUNLEVEL_LUA;

                taskDefinition.Triggers.Create(_TASK_TRIGGER_TYPE2.TASK_TRIGGER_LOGON);

                IExecAction action = (IExecAction)taskDefinition.Actions.Create(_TASK_ACTION_TYPE.TASK_ACTION_EXEC);
                action.Path = "\"" + path + "\"";
                action.Arguments = "System";

                taskDefinition.Settings.ExecutionTimeLimit = "PT0S";   // 没有限制
                taskDefinition.Settings.DisallowStartIfOnBatteries = false;  // 使用电池模式时也运行
                taskDefinition.Settings.RunOnlyIfIdle = false;    // 不管计算机是否闲置
            
                IRegisteredTask regTask = folder.RegisterTaskDefinition(taskName, taskDefinition, (int)_TASK_CREATION.TASK_CREATE_OR_UPDATE, null, null, _TASK_LOGON_TYPE.TASK_LOGON_GROUP, "");

                IRunningTask runTask = regTask.Run(null);

                return runTask.State;
            }
            catch (Exception ex)
            {
                TaskScheduler.Util.WriteLogFile(TaskScheduler.Util.LogType.Exception, ex.Message + ex.StackTrace);
            }

            return _TASK_STATE.TASK_STATE_UNKNOWN;
        }

    }
}
