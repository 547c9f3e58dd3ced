// Stand-in of the runtime's portable python.exe: runs Debian's python3 (or $MIROBEX_PYTHON) with the same arguments and the same stdin/stdout/stderr.
using System;
using System.Diagnostics;
using System.Linq;

namespace MirobexStandIns
{
    internal static class PortablePythonProgram
    {
        private static int Main(string[] args)
        {
            string python = Environment.GetEnvironmentVariable("MIROBEX_PYTHON");
            var info = new ProcessStartInfo(string.IsNullOrWhiteSpace(python) ? "python3" : python, string.Join(" ", args.Select(Quote)))
            {
                // No redirection: the child inherits this process's standard streams, so the caller talks to python3 directly.
                UseShellExecute = false
            };
            using (Process process = Process.Start(info))
            {
                process.WaitForExit();
                return process.ExitCode;
            }
        }

        private static string Quote(string value)
        {
            if (value.Length > 0 && value.IndexOfAny(new[] { ' ', '\t', '"', '\\' }) < 0) return value;
            return "\"" + value.Replace("\\", "\\\\").Replace("\"", "\\\"") + "\"";
        }
    }
}
