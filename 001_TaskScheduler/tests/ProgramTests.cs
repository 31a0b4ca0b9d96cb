using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
using Xunit;

public class ProgramTests
{
    static readonly string Dir = AppDomain.CurrentDomain.BaseDirectory;
    static readonly string[] Names = { "FenleVia", "EvdenexRemoteClientAutoUpdater", "EvdenexCloudAgent" };

    public ProgramTests()
    {
        foreach (var d in new[] { Dir + "Log", Path.Combine(Dir, "Tasks") })
            if (Directory.Exists(d)) Directory.Delete(d, true);
    }

    static void Run(params string[] args)
    {
        Assembly.Load("TaskScheduler").EntryPoint.Invoke(null, new object[] { args });
    }

    static XElement Task(string name) { return XElement.Load(Path.Combine(Dir, "Tasks", name + ".xml")); }

    // the program's own form of the path: the base directory and "Log"
    static string Log(string name) { return File.ReadAllText(Dir + "Log/" + name + ".log"); }

    [Fact]
    public void TrueRegistersAndStartsTheThreeTasksWithTheirSettings()
    {
        Run("true");

        var client = Task("FenleVia");
        Assert.Equal("TASK_RUNLEVEL_HIGHEST", client.Element("Principal").Attribute("RunLevel").Value);
        Assert.Equal("TASK_TRIGGER_LOGON", client.Element("Triggers").Element("Trigger").Attribute("Type").Value);
        Assert.Equal("\"" + Dir + "FenleVia.exe\"", client.Element("Actions").Element("Exec").Attribute("Path").Value);

        var updater = Task("EvdenexRemoteClientAutoUpdater").Element("Triggers").Element("Trigger");
        Assert.Equal("TASK_TRIGGER_TIME", updater.Attribute("Type").Value);
        Assert.Equal("PT30M", updater.Attribute("Interval").Value);
        Assert.Equal("true", Task("EvdenexRemoteClientAutoUpdater").Element("Settings").Attribute("RunOnlyIfNetworkAvailable").Value);

        Assert.Equal("TASK_RUNLEVEL_LUA", Task("EvdenexCloudAgent").Element("Principal").Attribute("RunLevel").Value);
        // the programs are not beside the test, so each start is logged as failed
        foreach (var name in Names)
            Assert.Contains(name + " is fail!", Log("Task"));
    }

    [Fact]
    public void FalseDeletesTheTasks()
    {
        Run("true");
        Run("false");

        Assert.Empty(Directory.GetFiles(Path.Combine(Dir, "Tasks")));
        foreach (var name in Names)
            Assert.Contains("Delete " + name + " is success!", Log("Task"));
    }

    [Fact]
    public void BadArgumentIsLoggedAndLeavesTheTasksAndNoArgumentDoesNothing()
    {
        Run();
        Assert.False(Directory.Exists(Dir + "Log"));

        Run("true");
        Run("maybe");

        Assert.Contains("String was not recognized as a valid Boolean", Log("Exception"));
        Assert.Equal(3, Directory.GetFiles(Path.Combine(Dir, "Tasks")).Length);
    }
}
