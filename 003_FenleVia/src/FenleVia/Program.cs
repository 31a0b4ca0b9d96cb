/*
 * Runs a windowless process that answers requests on the named pipe "FenleVia". Main exits when
 * another instance already owns the named event of the same name. Otherwise it starts the pipe
 * server on a background task and runs a message loop with no form, which keeps the process alive.
 * Each request goes to PipeHandle, which only answers "Temperature".
 */
using System;
using System.Diagnostics;
using System.Threading;
using System.Windows.Forms;
using System.Threading.Tasks;

namespace FenleVia
{
    internal static class Program
    {
        /// <summary>
        /// One instance is shared by all pipe requests, so every request reuses the same opened
        /// Computer.
        /// </summary>
        static HardwareInfo _cpuSensor = new HardwareInfo();

        private static EventWaitHandle ProgramStarted { get; set; }

        
        /// <summary>
        ///应用程序的主入口点。
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            
            bool createNew;
            // The named event serves as a single-instance marker. createNew is false when another
            // process already created it, and keeping the handle in a static property holds it for
            // the process lifetime.
            ProgramStarted = new EventWaitHandle(false, EventResetMode.AutoReset, "FenleVia", out createNew);
            if (!createNew)
            {
                Console.WriteLine("An object is running and exit!");
                Environment.Exit(0);
            }

            InitPipeServer();

            Application.Run();
        }

        private static void InitPipeServer()
        {
            var tools = new Tools();
            Task.Factory.StartNew(() =>
            {
                try
                {
                    var pipeServer = new CommNamePipe.PipeServer("FenleVia");
                    pipeServer.ConnectHandle = PipeHandle;
                    // Each Listen returns after one message, and the loop re-arms the pipe for the
                    // next client. Any exception leaves the loop, is logged, and ends serving for
                    // this run.
                    while (true)
                    {
                        pipeServer.Listen();
                    }
                }
                catch (Exception ex)
                {
                    tools.WriteLogFile(LogType.Exception, "{0}\r\n", ex.Message + ex.StackTrace);
                }
            });
        }

        private static string PipeHandle(string msg)
        {
            // An empty reply makes PipeServer send nothing back.
            if (string.IsNullOrEmpty(msg)) return "";

            switch (msg)
            {
                case "Temperature":
                    return _cpuSensor.GetCPUTemperature();
            }
            return "";

        }

        /// <summary>
        /// Kills every process whose name matches exactly. A failure is only printed to the console
        /// and stops the remaining kills.
        /// </summary>
        private static void KillProcess(string processName)
        {
            try
            {
                Process[] myproc = Process.GetProcesses();
                foreach (var process in myproc)
                {
                    if (process.ProcessName == processName)
                    {
                        process.Kill();
                    }
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
            }
        }

    }
}
