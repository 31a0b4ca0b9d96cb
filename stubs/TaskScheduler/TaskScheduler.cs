// Plain stand-in for the Windows Task Scheduler ("TaskScheduler" type library of taskschd.dll), a host feature that
// is not there off Windows. Only the members TaskScheduler.exe calls; enum values as Windows defines them.
// It keeps each registered task as an XML file in the folder "Tasks" beside the program, lists and deletes those
// files, and Run starts the task's program with its arguments: the task is running while that process runs.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace TaskScheduler
{
    public enum _TASK_STATE { TASK_STATE_UNKNOWN = 0, TASK_STATE_READY = 3, TASK_STATE_RUNNING = 4 }
    public enum _TASK_RUNLEVEL { TASK_RUNLEVEL_LUA = 0, TASK_RUNLEVEL_HIGHEST = 1 }
    public enum _TASK_TRIGGER_TYPE2 { TASK_TRIGGER_TIME = 1, TASK_TRIGGER_LOGON = 9 }
    public enum _TASK_ACTION_TYPE { TASK_ACTION_EXEC = 0 }
    public enum _TASK_CREATION { TASK_CREATE_OR_UPDATE = 6 }
    public enum _TASK_LOGON_TYPE { TASK_LOGON_GROUP = 4 }

    public interface ITaskFolder
    {
        void DeleteTask(string name, int flags);
        IRegisteredTaskCollection GetTasks(int flags);
        IRegisteredTask RegisterTaskDefinition(string path, ITaskDefinition definition, int flags, object userId,
            object password, _TASK_LOGON_TYPE logonType, object sddl);
    }

    public interface IRegisteredTaskCollection
    {
        int Count { get; }
        IRegisteredTask this[object index] { get; }
    }

    public interface IRegisteredTask
    {
        string Name { get; }
        IRunningTask Run(object parameters);
    }

    public interface IRunningTask { _TASK_STATE State { get; } }

    public interface ITaskDefinition
    {
        IRegistrationInfo RegistrationInfo { get; }
        IPrincipal Principal { get; }
        ITriggerCollection Triggers { get; }
        IActionCollection Actions { get; }
        ITaskSettings Settings { get; }
    }

    public interface IRegistrationInfo { string Author { get; set; } string Description { get; set; } }
    public interface IPrincipal { _TASK_RUNLEVEL RunLevel { get; set; } }
    public interface ITriggerCollection { ITrigger Create(_TASK_TRIGGER_TYPE2 type); }
    public interface ITrigger { _TASK_TRIGGER_TYPE2 Type { get; } }
    public interface ITimeTrigger : ITrigger { string StartBoundary { get; set; } IRepetitionPattern Repetition { get; } }
    public interface IRepetitionPattern { string Interval { get; set; } }
    public interface IActionCollection { IAction Create(_TASK_ACTION_TYPE type); }
    public interface IAction { }
    public interface IExecAction : IAction { string Path { get; set; } string Arguments { get; set; } }

    public interface ITaskSettings
    {
        string ExecutionTimeLimit { get; set; }
        bool DisallowStartIfOnBatteries { get; set; }
        bool RunOnlyIfIdle { get; set; }
        bool RunOnlyIfNetworkAvailable { get; set; }
    }

    public class TaskSchedulerClass
    {
        public void Connect(object serverName, object user, object domain, object password) { }

        public ITaskFolder GetFolder(string path)
        {
            return new TaskFolder(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Tasks"));
        }

        public ITaskDefinition NewTask(uint flags) { return new TaskDefinition(); }
    }

    class TaskFolder : ITaskFolder
    {
        private readonly string dir;

        public TaskFolder(string dir) { this.dir = dir; }

        private string FileOf(string name) { return Path.Combine(dir, name + ".xml"); }

        public void DeleteTask(string name, int flags)
        {
            if (!File.Exists(FileOf(name)))
                throw new FileNotFoundException("The task does not exist.", name);
            File.Delete(FileOf(name));
        }

        public IRegisteredTaskCollection GetTasks(int flags)
        {
            var names = Directory.Exists(dir) ? Directory.GetFiles(dir, "*.xml").Select(Path.GetFileNameWithoutExtension) : Enumerable.Empty<string>();
            return new RegisteredTaskCollection(names.OrderBy(n => n).Select(n => new RegisteredTask(n, FileOf(n))).ToList());
        }

        public IRegisteredTask RegisterTaskDefinition(string path, ITaskDefinition definition, int flags, object userId,
            object password, _TASK_LOGON_TYPE logonType, object sddl)
        {
            var d = (TaskDefinition)definition;
            var s = d.Settings;
            Directory.CreateDirectory(dir);
            new XElement("Task",
                new XElement("RegistrationInfo", new XAttribute("Author", d.RegistrationInfo.Author ?? ""),
                    new XAttribute("Description", d.RegistrationInfo.Description ?? "")),
                new XElement("Principal", new XAttribute("RunLevel", d.Principal.RunLevel), new XAttribute("LogonType", logonType)),
                new XElement("Triggers", d.TriggerList.Select(t => new XElement("Trigger", new XAttribute("Type", t.Type),
                    new XAttribute("StartBoundary", t.StartBoundary ?? ""), new XAttribute("Interval", t.Repetition.Interval ?? "")))),
                new XElement("Actions", d.ActionList.Select(a => new XElement("Exec", new XAttribute("Path", a.Path ?? ""),
                    new XAttribute("Arguments", a.Arguments ?? "")))),
                new XElement("Settings", new XAttribute("ExecutionTimeLimit", s.ExecutionTimeLimit ?? ""),
                    new XAttribute("DisallowStartIfOnBatteries", s.DisallowStartIfOnBatteries),
                    new XAttribute("RunOnlyIfIdle", s.RunOnlyIfIdle),
                    new XAttribute("RunOnlyIfNetworkAvailable", s.RunOnlyIfNetworkAvailable))
            ).Save(FileOf(path));
            return new RegisteredTask(path, FileOf(path));
        }
    }

    class RegisteredTaskCollection : IRegisteredTaskCollection
    {
        private readonly List<RegisteredTask> tasks;

        public RegisteredTaskCollection(List<RegisteredTask> tasks) { this.tasks = tasks; }

        public int Count { get { return tasks.Count; } }

        public IRegisteredTask this[object index] { get { return tasks[Convert.ToInt32(index) - 1]; } }
    }

    class RegisteredTask : IRegisteredTask
    {
        private readonly string file;

        public RegisteredTask(string name, string file) { Name = name; this.file = file; }

        public string Name { get; private set; }

        public IRunningTask Run(object parameters)
        {
            Process process = null;
            foreach (var exec in XElement.Load(file).Element("Actions").Elements("Exec"))
            {
                try
                {
                    process = Process.Start(new ProcessStartInfo(exec.Attribute("Path").Value.Trim('"'),
                        exec.Attribute("Arguments").Value) { UseShellExecute = false });
                }
                catch (Exception) { } // as on Windows: the run is made, its program fails to start and the task stays ready
            }
            return new RunningTask(process);
        }
    }

    class RunningTask : IRunningTask
    {
        private readonly Process process;

        public RunningTask(Process process) { this.process = process; }

        public _TASK_STATE State
        {
            get { return process != null && !process.HasExited ? _TASK_STATE.TASK_STATE_RUNNING : _TASK_STATE.TASK_STATE_READY; }
        }
    }

    class TaskDefinition : ITaskDefinition
    {
        public readonly List<Trigger> TriggerList = new List<Trigger>();
        public readonly List<ExecAction> ActionList = new List<ExecAction>();

        public IRegistrationInfo RegistrationInfo { get; } = new RegistrationInfoData();
        public IPrincipal Principal { get; } = new PrincipalData();
        public ITriggerCollection Triggers { get { return new TriggerCollection(TriggerList); } }
        public IActionCollection Actions { get { return new ActionCollection(ActionList); } }
        public ITaskSettings Settings { get; } = new TaskSettings();
    }

    class RegistrationInfoData : IRegistrationInfo { public string Author { get; set; } public string Description { get; set; } }
    class PrincipalData : IPrincipal { public _TASK_RUNLEVEL RunLevel { get; set; } }
    class RepetitionPattern : IRepetitionPattern { public string Interval { get; set; } }

    class TaskSettings : ITaskSettings
    {
        public string ExecutionTimeLimit { get; set; }
        public bool DisallowStartIfOnBatteries { get; set; }
        public bool RunOnlyIfIdle { get; set; }
        public bool RunOnlyIfNetworkAvailable { get; set; }
    }

    class Trigger : ITimeTrigger
    {
        public Trigger(_TASK_TRIGGER_TYPE2 type) { Type = type; }
        public _TASK_TRIGGER_TYPE2 Type { get; private set; }
        public string StartBoundary { get; set; }
        public IRepetitionPattern Repetition { get; } = new RepetitionPattern();
    }

    class TriggerCollection : ITriggerCollection
    {
        private readonly List<Trigger> list;
        public TriggerCollection(List<Trigger> list) { this.list = list; }
        public ITrigger Create(_TASK_TRIGGER_TYPE2 type) { var t = new Trigger(type); list.Add(t); return t; }
    }

    class ExecAction : IExecAction { public string Path { get; set; } public string Arguments { get; set; } }

    class ActionCollection : IActionCollection
    {
        private readonly List<ExecAction> list;
        public ActionCollection(List<ExecAction> list) { this.list = list; }
        public IAction Create(_TASK_ACTION_TYPE type) { var a = new ExecAction(); list.Add(a); return a; }
    }
}
