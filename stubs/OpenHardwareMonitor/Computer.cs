// Plain stand-in for the hardware-monitor library (OpenHardwareMonitorLib, a device library that is not served).
// It reads Linux hwmon: each folder of /sys/class/hwmon (or of the folder that the environment variable
// OPENHARDWAREMONITOR_HWMON names, laid out the same way) is one chip, with the files name, tempN_label and tempN_input
// (millidegrees Celsius). A chip named coretemp (Intel) or k10temp (AMD) is a CPU hardware; its package reading
// ("Package id N", or k10temp's "Tctl") is the sensor "CPU Package". Every other chip is a sub-hardware of one Mainboard
// hardware, its sensors named by their labels (a chip that labels a reading "CPU" gives the sensor "CPU").
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace OpenHardwareMonitor.Hardware
{
    public class Computer : IComputer
    {
        private bool open, cpuEnabled, mainboardEnabled;
        private IHardware[] hardware = new IHardware[0];

        public bool CPUEnabled { get { return cpuEnabled; } set { cpuEnabled = value; Scan(); } }
        public bool MainboardEnabled { get { return mainboardEnabled; } set { mainboardEnabled = value; Scan(); } }
        public IHardware[] Hardware { get { return hardware; } }

        public void Open()
        {
            open = true;
            Scan();
        }

        public void Accept(IVisitor visitor)
        {
            visitor.VisitComputer(this);
        }

        public void Traverse(IVisitor visitor)
        {
            foreach (var item in hardware)
                item.Accept(visitor);
        }

        private void Scan()
        {
            var list = new List<IHardware>();
            var root = Environment.GetEnvironmentVariable("OPENHARDWAREMONITOR_HWMON") ?? "/sys/class/hwmon";
            if (open && Directory.Exists(root))
            {
                var chips = Directory.GetDirectories(root).OrderBy(d => d, StringComparer.Ordinal).Select(Chip.Read).ToArray();
                if (cpuEnabled)
                    list.AddRange(chips.Where(c => c.HardwareType == HardwareType.CPU));
                if (mainboardEnabled)
                    list.Add(new Chip(HardwareType.Mainboard, new ISensor[0],
                        chips.Where(c => c.HardwareType != HardwareType.CPU).ToArray()));
            }
            hardware = list.ToArray();
        }
    }

    internal class Chip : IHardware
    {
        public Chip(HardwareType type, ISensor[] sensors, IHardware[] subHardware)
        {
            HardwareType = type;
            Sensors = sensors;
            SubHardware = subHardware;
        }

        public HardwareType HardwareType { get; }
        public ISensor[] Sensors { get; }
        public IHardware[] SubHardware { get; }

        public static Chip Read(string folder)
        {
            var name = ReadText(Path.Combine(folder, "name"));
            var isCpu = name == "coretemp" || name == "k10temp";
            var sensors = Directory.GetFiles(folder, "temp*_input").OrderBy(f => f, StringComparer.Ordinal).Select(input =>
            {
                var prefix = Path.GetFileName(input).Replace("_input", "");
                var label = ReadText(Path.Combine(folder, prefix + "_label")) ?? prefix;
                if (isCpu && (label.StartsWith("Package id") || label == "Tctl"))
                    label = "CPU Package";
                return new TemperatureSensor(label, input);
            });
            return new Chip(isCpu ? HardwareType.CPU : HardwareType.Mainboard, sensors.ToArray<ISensor>(), new IHardware[0]);
        }

        internal static string ReadText(string file)
        {
            try
            {
                return File.ReadAllText(file).Trim();
            }
            catch (IOException)
            {
                return null;
            }
        }

        public void Update()
        {
            foreach (TemperatureSensor sensor in Sensors)
                sensor.Update();
        }

        public void Accept(IVisitor visitor)
        {
            visitor.VisitHardware(this);
        }
    }

    internal class TemperatureSensor : ISensor
    {
        private readonly string input;

        public TemperatureSensor(string name, string input)
        {
            Name = name;
            this.input = input;
        }

        public SensorType SensorType { get { return SensorType.Temperature; } }
        public string Name { get; }
        public float? Value { get; private set; }

        public void Update()
        {
            int milli;
            Value = int.TryParse(Chip.ReadText(input), out milli) ? milli / 1000f : (float?)null;
        }
    }
}
