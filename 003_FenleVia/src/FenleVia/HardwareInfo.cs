/*
 * Reads the CPU temperature through OpenHardwareMonitor. The constructor opens a Computer with CPU
 * and mainboard monitoring enabled. Each query first refreshes every hardware item with
 * UpdateVisitor, then looks for a CPU temperature sensor named "CPU Package", and falls back to a
 * mainboard sub-hardware sensor named "CPU". The reading is returned as text, or as an empty
 * string when neither sensor gives a value.
 */
using OpenHardwareMonitor.Hardware;

namespace FenleVia
{
    public class HardwareInfo
    {
        UpdateVisitor updateVisitor = new UpdateVisitor();
        private Computer computer = new Computer();

        public HardwareInfo()
        {
            computer.Open();
            computer.CPUEnabled = true;
            computer.MainboardEnabled = true;
            // Takes a first reading so sensors are populated before the first query.
            computer.Accept(updateVisitor);
        }

        public string GetCPUTemperature()
        {
            computer.Accept(updateVisitor);

            //找CPU
            var temperature = string.Empty;
            foreach (var hardwareItem in computer.Hardware)
            {
                if (hardwareItem.HardwareType == HardwareType.CPU)
                {
                    foreach (var sensor in hardwareItem.Sensors)
                    {
                        // If several CPUs report this sensor, the last one found wins.
                        if (sensor.SensorType == SensorType.Temperature && sensor.Name == "CPU Package")
                        {
                            // Value is nullable; a null reading becomes an empty string, which
                            // makes the method try the mainboard search below.
                            temperature = sensor.Value.ToString();
                        }
                    }
                }
            }

            if (!string.IsNullOrEmpty(temperature))
            {
                return temperature;
            }

            //找主板
            foreach (var hardwareItem in computer.Hardware)
            {
                if (hardwareItem.HardwareType == HardwareType.Mainboard)
                {
                    // Only sub-hardware sensors are searched here, not sensors directly on the
                    // mainboard item.
                    foreach (var subHardware in hardwareItem.SubHardware)
                    {
                        foreach (var sensor in subHardware.Sensors)
                        {
                            if (sensor.SensorType == SensorType.Temperature && sensor.Name == "CPU")
                            {
                                temperature = sensor.Value.ToString();
                            }
                        }
                    }
                }
            }
            return temperature;
        }
    }

    /// <summary>
    /// Refreshes readings: VisitComputer walks the top-level hardware, and VisitHardware updates
    /// each item and then recurses into its sub-hardware, so mainboard sub-hardware sensors are
    /// current before GetCPUTemperature reads them.
    /// </summary>
    public class UpdateVisitor : IVisitor
    {
        public void VisitComputer(IComputer computer)
        {
            computer.Traverse(this);
        }
        public void VisitHardware(IHardware hardware)
        {
            hardware.Update();
            foreach (IHardware subHardware in hardware.SubHardware)
                subHardware.Accept(this);
        }
        public void VisitSensor(ISensor sensor) { }
        public void VisitParameter(IParameter parameter) { }
    }

}
