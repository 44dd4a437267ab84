/*
 * Tests GaugeUtils' text lookup by reflection. It writes a ValuesMonitor resources file beside the
 * gauge assembly and a master text file, then sets the two static resource managers. It checks
 * that keys get the "Gauge." prefix, that the master text wins over the ValuesMonitor one, and
 * that arguments fill the placeholders. When neither source has the key, the prefixed key itself
 * comes back.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using CalraVia.Core.Resources;
using Xunit;

namespace CalraVia.GUI.Gauge.Util.Tests
{
    public class GaugeUtilsTests
    {
        // GaugeUtils is internal to its assembly: reached by reflection.
        static readonly Type Utils = Assembly.Load("CalraVia.GUI.Gauge.Util").GetType("CalraVia.GUI.Gauge.Util.GaugeUtils");

        static object Call(string method, params object[] args)
        {
            // The overload is chosen by the arguments' runtime types, so GetString("max", "6",
            // "bar") needs a three-string overload; arguments must not be null, because GetType is
            // called on each.
            return Utils.GetMethod(method, BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic, null,
                args.Select(a => a.GetType()).ToArray(), null).Invoke(null, args);
        }

        [Fact]
        public void GetString_LooksTheGaugeKeyUpInTheCallersTextsThenTheValuesMonitorOnes()
        {
            string folder = Path.Combine(Path.GetDirectoryName(Utils.Assembly.Location), "CalraVia.GUI.ValuesMonitor.Resources");
            Directory.CreateDirectory(folder);
            File.WriteAllLines(Path.Combine(folder, "CalraVia.GUI.ValuesMonitor.strings.en.resources"),
                new[] { "Gauge.title=Pressure", "Gauge.max=Top {0} {1}", "unit=bar" });
            string master = Path.GetTempFileName();
            File.WriteAllLines(master, new[] { "Gauge.max=Max {0} {1}" });

            // Static properties: they stay set for the rest of the process.
            Utils.GetProperty("ValuesMonitorResourceManager").SetValue(null, Call("GetResourceManager", "en"));
            Utils.GetProperty("Master").SetValue(null, new TxtResourceManager(master, "en"));

            Assert.Equal("Pressure", Call("GetString", "title"));
            // The master's "Max {0} {1}" is used instead of "Top {0} {1}", giving "Max 6 bar".
            Assert.Equal("Max 6 bar", Call("GetString", "max", "6", "bar"));
            Assert.Equal("bar", Call("GetStringWithoutPrefix", "unit"));
            // Neither source has Gauge.min, so the prefixed key is returned.
            Assert.Equal("Gauge.min", Call("GetString", "min"));
            File.Delete(master);
        }
    }
}
