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
        public void EachRequestReadsTheSensorAgain()
        {
            var folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName(), "hwmon0")).FullName;
            File.WriteAllText(Path.Combine(folder, "name"), "coretemp\n");
            File.WriteAllText(Path.Combine(folder, "temp1_label"), "Package id 0\n");
            File.WriteAllText(Path.Combine(folder, "temp1_input"), "52500\n");
            Environment.SetEnvironmentVariable("OPENHARDWAREMONITOR_HWMON", Path.GetDirectoryName(folder));
            var info = new HardwareInfo();
            Assert.Equal(52.5f.ToString(), info.GetCPUTemperature());

            File.WriteAllText(Path.Combine(folder, "temp1_input"), "70000\n");
            Assert.Equal(70f.ToString(), info.GetCPUTemperature());
            Directory.Delete(Path.GetDirectoryName(folder), true);
        }

        [Fact]
        public void NoCpuSensorGivesEmpty()
        {
            Assert.Equal("", GetCPUTemperature(new[] { "acpitz", "temp1", "27800" }));
        }
    }
}
