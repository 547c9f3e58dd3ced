// Stand-in of the update server https://mirobex.example: serves stable.json computed from the installer it serves, the installer, and voice runtime assets.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Net;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

namespace MirobexStandIns
{
    internal static class MirobexUpdateServerProgram
    {
        private const string HostName = "mirobex.example";
        private const string DownloadPrefix = "/downloads/mirobex/";
        private const string VoicePrefix = "/voice/";
        private const string PfxPassword = "mirobex-stand-in";

        private static string _version;
        private static string _versionFile;
        private static string _installer;
        private static string _summary;
        private static string _assets;
        private static bool _tampered;

        private static int Main(string[] args)
        {
            string bind = "127.0.0.1";
            int port = 443;
            string certDirectory = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "mirobex-stand-in", "tls");
            bool certificateOnly = false;
            _installer = Path.Combine(Path.GetDirectoryName(typeof(MirobexUpdateServerProgram).Assembly.Location), "MirobexSetup.exe");
            for (int i = 0; i < args.Length; i++)
            {
                switch (args[i])
                {
                    case "--version": _version = args[++i]; break;
                    case "--version-file": _versionFile = Path.GetFullPath(args[++i]); break;
                    case "--installer": _installer = Path.GetFullPath(args[++i]); break;
                    case "--summary": _summary = args[++i]; break;
                    case "--assets": _assets = Path.GetFullPath(args[++i]); break;
                    case "--tampered": _tampered = true; break;
                    case "--bind": bind = args[++i]; break;
                    case "--port": port = int.Parse(args[++i], CultureInfo.InvariantCulture); break;
                    case "--cert-dir": certDirectory = Path.GetFullPath(args[++i]); break;
                    case "--make-cert": certificateOnly = true; break;
                    default:
                        Console.Error.WriteLine("Unknown argument: " + args[i]);
                        Usage();
                        return 2;
                }
            }

            X509Certificate2 certificate = LoadOrCreateCertificate(certDirectory);
            Console.WriteLine("Certificate: " + Path.Combine(certDirectory, HostName + ".crt") + " (" + certificate.Thumbprint + ")");
            if (certificateOnly) return 0;
            if (_version == null && _versionFile == null)
            {
                Usage();
                return 2;
            }
            if (!File.Exists(_installer))
            {
                Console.Error.WriteLine("Installer not found: " + _installer);
                return 2;
            }

            var server = new MiniHttpServer("update", IPAddress.Parse(bind), port, certificate, Handle);
            server.Start();
            Console.WriteLine("Serving https://" + HostName + DownloadPrefix + "stable.json on " + bind + ":" + server.Port +
                              (_tampered ? " (installer bytes TAMPERED)" : string.Empty) +
                              (_assets != null ? "; voice assets from " + _assets + " under https://" + HostName + VoicePrefix : string.Empty));
            server.Run();
            return 0;
        }

        private static void Usage()
        {
            Console.Error.WriteLine("Usage: MirobexUpdateServer (--version 1.2.3.4 | --version-file FILE) [--installer FILE] [--summary TEXT] [--tampered]");
            Console.Error.WriteLine("                          [--assets DIR] [--bind 127.0.0.1] [--port 443] [--cert-dir DIR] | --make-cert [--cert-dir DIR]");
        }

        private static HttpResponseData Handle(HttpRequestData request)
        {
            if (request.Method != "GET" && request.Method != "HEAD")
                return HttpResponseData.Json(405, new Dictionary<string, object> { { "error", "only GET" } });
            string host = (request.Header("Host") ?? string.Empty).Split(':')[0];
            if (!host.Equals(HostName, StringComparison.OrdinalIgnoreCase))
                return HttpResponseData.Json(404, new Dictionary<string, object> { { "error", "unknown host " + host } });

            string version = CurrentVersion();
            string installerName = "MirobexSetup-" + version + ".exe";
            if (request.Path == DownloadPrefix + "stable.json")
                return HttpResponseData.Json(200, Manifest(version, installerName));
            if (request.Path == DownloadPrefix + installerName)
                return new HttpResponseData { ContentType = "application/octet-stream", Body = InstallerBytesToServe() };
            if (_assets != null && request.Path.StartsWith(VoicePrefix, StringComparison.Ordinal))
            {
                string name = Uri.UnescapeDataString(request.Path.Substring(VoicePrefix.Length));
                string file = Path.Combine(_assets, name);
                if (name.Length > 0 && name.IndexOfAny(new[] { '/', '\\' }) < 0 && name != ".." && File.Exists(file))
                    return new HttpResponseData { ContentType = "application/octet-stream", Body = File.ReadAllBytes(file) };
            }
            return HttpResponseData.Json(404, new Dictionary<string, object> { { "error", "not found: " + request.Path } });
        }

        /// <summary>The version is read on every request, so editing the version file announces a new release without a restart.</summary>
        private static string CurrentVersion()
        {
            string text = _versionFile != null ? File.ReadAllText(_versionFile).Trim() : _version;
            return text;
        }

        /// <summary>Size, SHA-256 and date come from the installer file as it is now.</summary>
        private static Dictionary<string, object> Manifest(string version, string installerName)
        {
            byte[] installer = File.ReadAllBytes(_installer);
            string sha256;
            using (var sha = SHA256.Create())
            {
                sha256 = BitConverter.ToString(sha.ComputeHash(installer)).Replace("-", "").ToLowerInvariant();
            }
            string summary = _summary ?? string.Format(CultureInfo.InvariantCulture,
                "Выпуск {0}: установщик {1}, {2} байт.", version, Path.GetFileName(_installer), installer.Length);
            return new Dictionary<string, object>
            {
                { "schemaVersion", 1 },
                { "channel", "stable" },
                { "product", "MirobexRoadTools-Road16-x64" },
                { "version", version },
                { "publishedUtc", File.GetLastWriteTimeUtc(_installer).ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", CultureInfo.InvariantCulture) },
                { "installer", new Dictionary<string, object>
                    {
                        { "url", "https://" + HostName + DownloadPrefix + installerName },
                        { "sha256", sha256 },
                        { "size", (long)installer.Length }
                    } },
                { "releaseNotes", new Dictionary<string, object> { { "summary", summary } } },
                { "minimumHost", new Dictionary<string, object> { { "roburMajor", 16 }, { "architecture", "x64" } } }
            };
        }

        /// <summary>With --tampered, one byte in the middle is changed: same size, other SHA-256, so only the client's hash check can refuse it.</summary>
        private static byte[] InstallerBytesToServe()
        {
            byte[] bytes = File.ReadAllBytes(_installer);
            if (_tampered) bytes[bytes.Length / 2] ^= 0x5A;
            return bytes;
        }

        private static X509Certificate2 LoadOrCreateCertificate(string directory)
        {
            string pfx = Path.Combine(directory, HostName + ".pfx");
            if (!File.Exists(pfx))
            {
                Directory.CreateDirectory(directory);
                string key = Path.Combine(directory, HostName + ".key");
                string crt = Path.Combine(directory, HostName + ".crt");
                // Self-signed for the one name, marked as its own CA so that it can sit in a trust store.
                RunOpenSsl("req -x509 -newkey rsa:2048 -nodes -sha256 -days 825 -keyout \"" + key + "\" -out \"" + crt + "\" -subj /CN=" + HostName +
                           " -addext subjectAltName=DNS:" + HostName + " -addext basicConstraints=critical,CA:TRUE" +
                           " -addext keyUsage=critical,digitalSignature,keyEncipherment,keyCertSign -addext extendedKeyUsage=serverAuth");
                // Mono reads only the older PKCS#12 ciphers.
                RunOpenSsl("pkcs12 -export -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1 -out \"" + pfx + "\" -inkey \"" + key + "\" -in \"" + crt +
                           "\" -passout pass:" + PfxPassword);
                Console.WriteLine("Created a self-signed certificate for " + HostName + " in " + directory);
            }
            return new X509Certificate2(pfx, PfxPassword, X509KeyStorageFlags.Exportable);
        }

        private static void RunOpenSsl(string arguments)
        {
            var info = new ProcessStartInfo("openssl", arguments) { UseShellExecute = false, RedirectStandardError = true };
            using (Process process = Process.Start(info))
            {
                string error = process.StandardError.ReadToEnd();
                process.WaitForExit();
                if (process.ExitCode != 0) throw new InvalidOperationException("openssl " + arguments.Split(' ')[0] + " failed: " + error);
            }
        }
    }
}
