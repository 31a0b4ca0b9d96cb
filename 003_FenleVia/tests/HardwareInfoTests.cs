using System;
using System.IO;
using FenleVia;
using Xunit;

namespace FenleVia.Tests
{
    public class HardwareInfoTests
    {
        // Lays out a hwmon folder: each chip is (name, label, millidegrees) and gets its own hwmonN folder.
        private static string GetCPUTemperature(params string[][] chips)
        {
            var root = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            for (var i = 0; i < chips.Length; i++)
            {
                var folder = Directory.CreateDirectory(Path.Combine(root, "hwmon" + i)).FullName;
                File.WriteAllText(Path.Combine(folder, "name"), chips[i][0] + "\n");
                File.WriteAllText(Path.Combine(folder, "temp1_label"), chips[i][1] + "\n");
                File.WriteAllText(Path.Combine(folder, "temp1_input"), chips[i][2] + "\n");
            }
            Environment.SetEnvironmentVariable("OPENHARDWAREMONITOR_HWMON", root);
            try
            {
                return new HardwareInfo().GetCPUTemperature();
            }
            finally
            {
                Directory.Delete(root, true);
            }
        }

        [Fact]
        public void PackageSensorIsTakenBeforeMainboard()
        {
            Assert.Equal(52.5f.ToString(), GetCPUTemperature(new[] { "thinkpad", "CPU", "61000" },
                new[] { "coretemp", "Package id 0", "52500" }));
        }

        [Fact]
        public void MainboardCpuSensorWithoutPackage()
        {
            Assert.Equal(61f.ToString(), GetCPUTemperature(new[] { "acpitz", "temp1", "27800" }, new[] { "thinkpad", "CPU", "61000" }));
        }

        [Fact]
        public void NoCpuSensorGivesEmpty()
        {
            Assert.Equal("", GetCPUTemperature(new[] { "acpitz", "temp1", "27800" }));
        }
    }
}
