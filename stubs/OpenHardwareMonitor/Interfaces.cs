// Plain stand-in for the hardware-monitor library (OpenHardwareMonitorLib, a device library that is not served).
// Only the types and members FenleVia calls. The readings come from Linux hwmon (see Computer.cs).
namespace OpenHardwareMonitor.Hardware
{
    public enum HardwareType { CPU, Mainboard }

    public enum SensorType { Temperature }

    public interface IParameter { }

    public interface IVisitor
    {
        void VisitComputer(IComputer computer);
        void VisitHardware(IHardware hardware);
        void VisitSensor(ISensor sensor);
        void VisitParameter(IParameter parameter);
    }

    public interface IComputer
    {
        void Traverse(IVisitor visitor);
    }

    public interface IHardware
    {
        HardwareType HardwareType { get; }
        ISensor[] Sensors { get; }
        IHardware[] SubHardware { get; }
        void Update();
        void Accept(IVisitor visitor);
    }

    public interface ISensor
    {
        SensorType SensorType { get; }
        string Name { get; }
        float? Value { get; }
    }
}
