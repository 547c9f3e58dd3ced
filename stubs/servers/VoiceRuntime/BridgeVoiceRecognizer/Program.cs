// Stand-in of the microphone helper BridgeVoiceRecognizer.exe: "records" the next phrase the user queued (spoken by espeak-ng, the phrase kept in the wav).
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;

namespace MirobexStandIns
{
    /// <summary>
    /// The user queues what they "say" as lines of a text file (MIROBEX_MIC_PHRASES, default microphone-phrases.txt beside this exe),
    /// e.g. with `BridgeVoiceRecognizer.exe --say "открой ограждения"`. Each recording takes the first line and removes it.
    /// While the queue is empty the microphone hears silence: after MIROBEX_MIC_WAIT_SECONDS (default 30) it reports no speech.
    /// </summary>
    internal static class BridgeVoiceRecognizerProgram
    {
        private static readonly UTF8Encoding Utf8 = new UTF8Encoding(false);

        private static int Main(string[] args)
        {
            Console.OutputEncoding = Utf8;
            try
            {
                if (args.Length == 2 && args[0] == "--record") return Record(args[1]);
                if (args.Length == 2 && args[0] == "--say")
                {
                    File.AppendAllText(QueuePath(), args[1].Replace('\n', ' ').Replace('\r', ' ') + "\n", Utf8);
                    return 0;
                }
                if (args.Length == 0) return Legacy();
                Console.Error.WriteLine("Usage: BridgeVoiceRecognizer.exe [--record OUTPUT.wav | --say PHRASE]");
                return 2;
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine(ex.Message);
                return 1;
            }
        }

        private static int Record(string wavPath)
        {
            string phrase = WaitForPhrase(WaitSeconds(30));
            if (phrase == null)
            {
                Console.WriteLine(JsonText.Write(new Dictionary<string, object> { { "noSpeech", true } }));
                return 0;
            }
            wavPath = Path.GetFullPath(wavPath);
            Directory.CreateDirectory(Path.GetDirectoryName(wavPath));
            Speak(phrase, wavPath);
            WavTranscript.Attach(wavPath, phrase);
            Console.WriteLine(JsonText.Write(new Dictionary<string, object> { { "audio", wavPath } }));
            return 0;
        }

        /// <summary>The legacy dialog's mode: READY once listening, then one line with what was heard.</summary>
        private static int Legacy()
        {
            string model = Path.Combine(Environment.CurrentDirectory, "model", "vosk-model-small-ru-0.22");
            if (!Directory.Exists(model))
            {
                Console.Error.WriteLine("Model not found: " + model);
                return 1;
            }
            Console.WriteLine("READY");
            Console.Out.Flush();
            string phrase = WaitForPhrase(WaitSeconds(20));
            Console.WriteLine(JsonText.Write(new Dictionary<string, object> { { "text", phrase ?? string.Empty } }));
            return 0;
        }

        private static int WaitSeconds(int fallback)
        {
            int value;
            string text = Environment.GetEnvironmentVariable("MIROBEX_MIC_WAIT_SECONDS");
            return int.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out value) && value >= 0 ? value : fallback;
        }

        private static string QueuePath()
        {
            string configured = Environment.GetEnvironmentVariable("MIROBEX_MIC_PHRASES");
            return string.IsNullOrWhiteSpace(configured)
                ? Path.Combine(Path.GetDirectoryName(typeof(BridgeVoiceRecognizerProgram).Assembly.Location), "microphone-phrases.txt")
                : Path.GetFullPath(configured);
        }

        private static string WaitForPhrase(int seconds)
        {
            var clock = Stopwatch.StartNew();
            while (true)
            {
                string phrase = TakePhrase(QueuePath());
                if (phrase != null) return phrase;
                if (clock.Elapsed.TotalSeconds >= seconds) return null;
                Thread.Sleep(200);
            }
        }

        /// <summary>Takes the first non-empty line out of the queue file under an exclusive lock.</summary>
        private static string TakePhrase(string path)
        {
            if (!File.Exists(path)) return null;
            try
            {
                using (var stream = new FileStream(path, FileMode.Open, FileAccess.ReadWrite, FileShare.None))
                {
                    var reader = new StreamReader(stream, Utf8);
                    List<string> lines = reader.ReadToEnd().Split('\n').Select(line => line.Trim()).Where(line => line.Length > 0).ToList();
                    if (lines.Count == 0) return null;
                    string phrase = lines[0];
                    byte[] rest = Utf8.GetBytes(string.Concat(lines.Skip(1).Select(line => line + "\n")));
                    stream.SetLength(0);
                    stream.Write(rest, 0, rest.Length);
                    return phrase;
                }
            }
            catch (IOException)
            {
                return null;
            }
        }

        /// <summary>The phrase is spoken into the wav by Debian's espeak-ng (Russian voice).</summary>
        private static void Speak(string phrase, string wavPath)
        {
            var info = new ProcessStartInfo("espeak-ng", "-v ru --stdin -w \"" + wavPath + "\"")
            {
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardError = true
            };
            using (Process process = Process.Start(info))
            {
                byte[] text = Utf8.GetBytes(phrase + "\n");
                process.StandardInput.BaseStream.Write(text, 0, text.Length);
                process.StandardInput.Close();
                string error = process.StandardError.ReadToEnd();
                process.WaitForExit();
                if (process.ExitCode != 0 || !File.Exists(wavPath)) throw new InvalidOperationException("espeak-ng failed: " + error);
            }
        }
    }
}
