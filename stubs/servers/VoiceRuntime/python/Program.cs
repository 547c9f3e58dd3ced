// Stand-in of the runtime's portable python.exe: runs Debian's python3 (or $MIROBEX_PYTHON) with the same arguments, the same stdout/stderr and its stdin passed on.
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;

namespace MirobexStandIns
{
    internal static class PortablePythonProgram
    {
        private static int Main(string[] args)
        {
            string python = Environment.GetEnvironmentVariable("MIROBEX_PYTHON");
            var info = new ProcessStartInfo(string.IsNullOrWhiteSpace(python) ? "python3" : python, string.Join(" ", args.Select(Quote)))
            {
                // The child inherits this process's output streams, so the caller reads python3 directly. Its input
                // comes through this process: when this one is killed or its own input closes, python3 reads the end
                // of its input and ends too, as the real python.exe would.
                UseShellExecute = false,
                RedirectStandardInput = true
            };
            using (Process process = Process.Start(info))
            {
                new Thread(() => Relay(Console.OpenStandardInput(), process.StandardInput.BaseStream)) { IsBackground = true }.Start();
                process.WaitForExit();
                return process.ExitCode;
            }
        }

        private static void Relay(Stream from, Stream to)
        {
            var buffer = new byte[4096];
            try
            {
                int count;
                while ((count = from.Read(buffer, 0, buffer.Length)) > 0)
                {
                    to.Write(buffer, 0, count);
                    to.Flush();
                }
                to.Close();
            }
            catch (IOException)
            {
                // python3 has ended: its exit ends this process.
            }
        }

        private static string Quote(string value)
        {
            if (value.Length > 0 && value.IndexOfAny(new[] { ' ', '\t', '"', '\\' }) < 0) return value;
            return "\"" + value.Replace("\\", "\\\\").Replace("\"", "\\\"") + "\"";
        }
    }
}
