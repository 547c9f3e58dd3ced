// Stand-in tool for the voice runtime's publisher: packs the runtime stand-ins into assets and writes runtime-manifest-v2.json, runtime-inventory-v2.json and (for a prepared folder) the receipt.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace MirobexStandIns
{
    internal static class VoiceRuntimeLayoutProgram
    {
        private const string ReceiptFileName = ".mirobex-voice-runtime-v2.json";
        private static readonly UTF8Encoding Utf8 = new UTF8Encoding(false);
        private static readonly DateTimeOffset ZipTime = new DateTimeOffset(2024, 1, 1, 0, 0, 0, TimeSpan.Zero);

        private sealed class Asset
        {
            public string Id;
            public string FileName;
            public string Format;
            public string RelativePath;
            public string ExtractTo;
            /// <summary>Path inside the runtime root → source file (for a zip: its entries; for a file: the file itself).</summary>
            public readonly List<KeyValuePair<string, string>> Contents = new List<KeyValuePair<string, string>>();
        }

        private static int Main(string[] args)
        {
            string app = null, assets = null, root = null, version = null;
            string baseUrl = "https://mirobex.example/voice/";
            bool saveRoot = false;
            for (int i = 0; i < args.Length; i++)
            {
                switch (args[i])
                {
                    case "--app": app = Path.GetFullPath(args[++i]); break;
                    case "--assets": assets = Path.GetFullPath(args[++i]); break;
                    case "--base-url": baseUrl = args[++i].TrimEnd('/') + "/"; break;
                    case "--root": root = Path.GetFullPath(args[++i]); break;
                    case "--runtime-version": version = args[++i]; break;
                    case "--save-root": saveRoot = true; break;
                    default: app = null; i = args.Length; break;
                }
            }
            if (app == null || assets == null || !File.Exists(Path.Combine(app, "DalvaTec.dll")))
            {
                Console.Error.WriteLine("Usage: VoiceRuntimeLayout --app DIR-OF-DalvaTec.dll --assets DIR [--base-url https://mirobex.example/voice/]");
                Console.Error.WriteLine("                         [--runtime-version V] [--root PREPARED-RUNTIME-DIR [--save-root]]");
                return 2;
            }

            string tools = Path.GetDirectoryName(typeof(VoiceRuntimeLayoutProgram).Assembly.Location);
            string voice = Path.Combine(app, "VoiceAssistant");
            Directory.CreateDirectory(voice);
            Directory.CreateDirectory(assets);
            // The helpers that the project looks up beside its assembly.
            File.Copy(Path.Combine(tools, "BridgeVoiceRecognizer.exe"), Path.Combine(voice, "BridgeVoiceRecognizer.exe"), true);
            File.Copy(Path.Combine(tools, "silero_worker.py"), Path.Combine(voice, "silero_worker.py"), true);
            string vosk = Path.Combine(voice, "model", "vosk-model-small-ru-0.22");
            Directory.CreateDirectory(vosk);
            File.WriteAllText(Path.Combine(vosk, "README"), "Stand-in: the microphone stand-in BridgeVoiceRecognizer.exe needs no model files; this folder only has to exist.\n", Utf8);

            // Model files are placeholders: the stand-ins only check that they are there.
            string models = assets;
            var modelFiles = new[] { "Qwen3-4B-Q4_K_M.gguf", "ggml-large-v3-turbo-q5_0.bin", "v5_cis_base_nostress.pt" };
            foreach (string name in modelFiles)
            {
                File.WriteAllText(Path.Combine(models, name), "Stand-in placeholder for the model " + name + "; the runtime stand-ins do not read it.\n", Utf8);
            }

            var list = new List<Asset>
            {
                ZipAsset("llama", "llama", Path.Combine(tools, "llama-server.exe")),
                ZipAsset("whisper", "whisper", Path.Combine(tools, "whisper-server.exe")),
                ZipAsset("python", "python", Path.Combine(tools, "python.exe")),
                FileAsset("llm-model", "models/" + modelFiles[0], Path.Combine(models, modelFiles[0])),
                FileAsset("whisper-model", "models/" + modelFiles[1], Path.Combine(models, modelFiles[1])),
                FileAsset("tts-model", "models/" + modelFiles[2], Path.Combine(models, modelFiles[2]))
            };
            foreach (Asset asset in list.Where(item => item.Format == "zip")) WriteZip(asset, Path.Combine(assets, asset.FileName));

            if (version == null)
            {
                // Derived from what is published, so a rebuilt stand-in gives a new runtime version.
                version = "standin-" + Sha256(Utf8.GetBytes(string.Join("|", list.Select(item => Sha256(File.ReadAllBytes(AssetFile(assets, item))))))).Substring(0, 12);
            }

            var manifest = new Dictionary<string, object>
            {
                { "schemaVersion", 2 },
                { "runtimeVersion", version },
                { "assets", list.Select(item =>
                    {
                        byte[] bytes = File.ReadAllBytes(AssetFile(assets, item));
                        return (object)new Dictionary<string, object>
                        {
                            { "id", item.Id },
                            { "url", baseUrl + Uri.EscapeDataString(item.FileName) },
                            { "sha256", Sha256(bytes) },
                            { "bytes", (long)bytes.Length },
                            { "format", item.Format },
                            { "relativePath", item.RelativePath },
                            { "extractTo", item.ExtractTo }
                        };
                    }).ToArray() }
            };
            string manifestPath = Path.Combine(voice, "runtime-manifest-v2.json");
            File.WriteAllText(manifestPath, JsonText.Write(manifest), Utf8);

            var inventory = new Dictionary<string, object>
            {
                { "schemaVersion", 1 },
                { "runtimeVersion", version },
                { "manifestSha256", Sha256(File.ReadAllBytes(manifestPath)) },
                { "entries", list.SelectMany(item => item.Contents).Select(entry =>
                    {
                        byte[] bytes = File.ReadAllBytes(entry.Value);
                        return (object)new Dictionary<string, object> { { "path", entry.Key }, { "bytes", (long)bytes.Length }, { "sha256", Sha256(bytes) } };
                    }).ToArray() }
            };
            string inventoryPath = Path.Combine(voice, "runtime-inventory-v2.json");
            File.WriteAllText(inventoryPath, JsonText.Write(inventory), Utf8);
            Console.WriteLine("Runtime " + version + ": manifest and inventory in " + voice + "; assets in " + assets + " (served as " + baseUrl + "…)");

            if (root != null)
            {
                Prepare(root, list, assets, manifestPath, inventoryPath, version);
                Console.WriteLine("Prepared runtime folder with receipt: " + root);
                if (saveRoot)
                {
                    string settings = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Mirobex", "VoiceLocal");
                    Directory.CreateDirectory(settings);
                    File.WriteAllText(Path.Combine(settings, "settings.json"), JsonText.Write(new Dictionary<string, object> { { "runtimeRoot", root } }), Utf8);
                    Console.WriteLine("Runtime root saved in " + Path.Combine(settings, "settings.json"));
                }
            }
            return 0;
        }

        private static Asset ZipAsset(string id, string folder, string exe)
        {
            var asset = new Asset { Id = id, FileName = id + ".zip", Format = "zip", RelativePath = "downloads/" + id + ".zip", ExtractTo = folder };
            asset.Contents.Add(new KeyValuePair<string, string>(folder + "/" + Path.GetFileName(exe), exe));
            return asset;
        }

        private static Asset FileAsset(string id, string relativePath, string source)
        {
            var asset = new Asset { Id = id, FileName = Path.GetFileName(source), Format = "file", RelativePath = relativePath, ExtractTo = string.Empty };
            asset.Contents.Add(new KeyValuePair<string, string>(relativePath, source));
            return asset;
        }

        private static string AssetFile(string assets, Asset asset)
        {
            return asset.Format == "zip" ? Path.Combine(assets, asset.FileName) : asset.Contents[0].Value;
        }

        /// <summary>Zip entries are named relative to the asset's extractTo folder.</summary>
        private static void WriteZip(Asset asset, string zipPath)
        {
            if (File.Exists(zipPath)) File.Delete(zipPath);
            using (ZipArchive archive = ZipFile.Open(zipPath, ZipArchiveMode.Create))
            {
                foreach (KeyValuePair<string, string> entry in asset.Contents)
                {
                    ZipArchiveEntry item = archive.CreateEntry(entry.Key.Substring(asset.ExtractTo.Length + 1), CompressionLevel.Optimal);
                    item.LastWriteTime = ZipTime;
                    using (Stream target = item.Open())
                    using (Stream source = File.OpenRead(entry.Value))
                    {
                        source.CopyTo(target);
                    }
                }
            }
        }

        /// <summary>Lays the runtime out as the setup dialog's install would, checks every inventory entry and then writes the receipt.</summary>
        private static void Prepare(string root, List<Asset> list, string assets, string manifestPath, string inventoryPath, string version)
        {
            Directory.CreateDirectory(root);
            string receipt = Path.Combine(root, ReceiptFileName);
            if (File.Exists(receipt)) File.Delete(receipt);
            foreach (Asset asset in list)
            {
                string target = Path.Combine(root, asset.RelativePath.Replace('/', Path.DirectorySeparatorChar));
                Directory.CreateDirectory(Path.GetDirectoryName(target));
                File.Copy(AssetFile(assets, asset), target, true);
                if (asset.Format == "zip")
                {
                    string folder = Path.Combine(root, asset.ExtractTo);
                    Directory.CreateDirectory(folder);
                    using (ZipArchive archive = ZipFile.OpenRead(target))
                    {
                        foreach (ZipArchiveEntry entry in archive.Entries) entry.ExtractToFile(Path.Combine(folder, entry.FullName.Replace('/', Path.DirectorySeparatorChar)), true);
                    }
                }
                if (asset.Id == "python")
                {
                    File.WriteAllText(Path.Combine(root, "python", "python312._pth"), "python312.zip\n.\nLib\\site-packages\nimport site\n", Utf8);
                }
            }
            foreach (object entry in (object[])JsonText.Get(JsonText.Read(File.ReadAllText(inventoryPath, Utf8)), "entries"))
            {
                string path = Path.Combine(root, ((string)JsonText.Get(entry, "path")).Replace('/', Path.DirectorySeparatorChar));
                if (!File.Exists(path) || Sha256(File.ReadAllBytes(path)) != (string)JsonText.Get(entry, "sha256"))
                    throw new InvalidDataException("Prepared runtime does not match the inventory: " + path);
            }
            var value = new Dictionary<string, object>
            {
                { "schemaVersion", 1 },
                { "runtimeVersion", version },
                { "manifestSha256", Sha256(File.ReadAllBytes(manifestPath)) },
                { "inventorySha256", Sha256(File.ReadAllBytes(inventoryPath)) },
                { "verifiedAtUtc", DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture) }
            };
            File.WriteAllText(receipt, JsonText.Write(value), Utf8);
        }

        private static string Sha256(byte[] bytes)
        {
            using (SHA256 sha = SHA256.Create())
            {
                return BitConverter.ToString(sha.ComputeHash(bytes)).Replace("-", "").ToLowerInvariant();
            }
        }
    }
}
