/*
 * Starts socat to join two pseudo-terminals, runs a PelsarioDevice on one end and opens the
 * library's Core on the other; xUnit builds it once for the "link" collection and disposes it
 * after the last test there. Port paths come from environment variables, else temporary paths
 * holding the process ID, so two runs get different links.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Nit.Pelsario.Comm.Core;
using Xunit;

namespace Nit.Pelsario.Tests
{
    /// <summary>
    /// A socat pseudo-terminal pair: the device stand-in on one end, the library's Core on the other.
    /// The port names come from the settings PELSARIO_HOST_PORT and PELSARIO_DEVICE_PORT (environment).
    /// </summary>
    public class LinkFixture : IDisposable
    {
        public readonly string HostPort = Environment.GetEnvironmentVariable("PELSARIO_HOST_PORT") ?? Path.Combine(Path.GetTempPath(), "pelsario-host-" + Process.GetCurrentProcess().Id);
        public readonly string DevicePort = Environment.GetEnvironmentVariable("PELSARIO_DEVICE_PORT") ?? Path.Combine(Path.GetTempPath(), "pelsario-device-" + Process.GetCurrentProcess().Id);
        public readonly PelsarioDevice.PelsarioDevice Device = new PelsarioDevice.PelsarioDevice();
        public readonly Core Core = CoreFactory.GetCore();
        private readonly Process socat;

        public LinkFixture()
        {
            // socat creates these paths as links, so old ones are removed first; otherwise the
            // wait below could see stale paths before socat is ready.
            File.Delete(HostPort);
            File.Delete(DevicePort);
            // Both ends are raw with no echo, and vmin=0 with vtime=1 lets reads return after a
            // tenth of a second without data.
            socat = Process.Start(new ProcessStartInfo("socat", string.Format("pty,raw,echo=0,vmin=0,vtime=1,link={0} pty,raw,echo=0,vmin=0,vtime=1,link={1}", HostPort, DevicePort)) { UseShellExecute = false });
            // Waits at most 50 × 100 ms = 5 seconds for both paths; if they never appear, the code
            // goes on and the start below fails.
            for (int i = 0; i < 50 && !(File.Exists(HostPort) && File.Exists(DevicePort)); i++)
                Thread.Sleep(100);
            try
            {
                Device.Start(DevicePort);
                // The serial receive timeout of 400 is the one a silent device runs into in
                // SessionTests.
                Core.SetupConfiguration("<serial rxTimeout=\"400\"/>");
                Core.Open(HostPort, false);
            }
            catch
            {
                // A failed start kills socat so no process is left behind, and the exception is
                // rethrown unchanged.
                socat.Kill();
                throw;
            }
        }

        public void Dispose()
        {
            // The core closes before the device stops and socat is killed, and the wait for exit
            // ensures the terminals are gone when Dispose returns.
            Core.Close();
            Device.Stop();
            socat.Kill();
            socat.WaitForExit();
        }
    }

    [CollectionDefinition("link")]
    public class LinkCollection : ICollectionFixture<LinkFixture> { }
}
