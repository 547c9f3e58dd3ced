// Stand-in of the Mirobex installer: installs nothing; it records that it was started (after the update dialog verified it).
using System;
using System.Globalization;
using System.IO;
using System.Security.Cryptography;

namespace MirobexStandIns
{
    internal static class MirobexSetupProgram
    {
        private static int Main(string[] args)
        {
            string self = typeof(MirobexSetupProgram).Assembly.Location;
            string hash;
            using (var sha = SHA256.Create())
            using (var stream = File.OpenRead(self))
            {
                hash = BitConverter.ToString(sha.ComputeHash(stream)).Replace("-", "").ToLowerInvariant();
            }
            // The log lies beside the started file (the update dialog's download folder), so a caller sees each start.
            string line = string.Format(CultureInfo.InvariantCulture, "{0:yyyy-MM-ddTHH:mm:ssZ} started {1} sha256={2} args=[{3}]",
                DateTime.UtcNow, Path.GetFileName(self), hash, string.Join(" ", args));
            File.AppendAllText(Path.Combine(Path.GetDirectoryName(self), "MirobexSetup.log"), line + Environment.NewLine);
            Console.WriteLine("Mirobex installer stand-in: nothing is installed. " + line);
            return 0;
        }
    }
}
