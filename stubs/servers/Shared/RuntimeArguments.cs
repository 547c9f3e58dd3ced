// Stand-in helper: reads the command lines the project gives llama-server.exe and whisper-server.exe (relative paths are under the working directory, the runtime root).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;

namespace MirobexStandIns
{
    internal sealed class RuntimeArguments
    {
        private readonly Dictionary<string, string> _values = new Dictionary<string, string>(StringComparer.Ordinal);

        public static RuntimeArguments Parse(string[] args)
        {
            var result = new RuntimeArguments();
            for (int i = 0; i < args.Length; i++)
            {
                if (!args[i].StartsWith("-", StringComparison.Ordinal)) continue;
                bool hasValue = i + 1 < args.Length && !(args[i + 1].Length > 1 && args[i + 1][0] == '-' && !char.IsDigit(args[i + 1][1]));
                result._values[args[i]] = hasValue ? args[++i] : string.Empty;
            }
            return result;
        }

        public string Get(string name, string fallback)
        {
            string value;
            return _values.TryGetValue(name, out value) ? value : fallback;
        }

        public int Port(int fallback)
        {
            return int.Parse(Get("--port", fallback.ToString(CultureInfo.InvariantCulture)), CultureInfo.InvariantCulture);
        }

        /// <summary>The full path of the file the option names (Windows separators allowed), or null after reporting it missing, as the real servers refuse to start without their model.</summary>
        public string ExistingFile(string name)
        {
            string value = Get(name, null);
            if (string.IsNullOrEmpty(value))
            {
                Console.Error.WriteLine("error: option " + name + " is required");
                return null;
            }
            string path = Path.GetFullPath(value.Replace('\\', Path.DirectorySeparatorChar));
            if (!File.Exists(path)) path = WithoutSeparators(value) ?? path;
            if (!File.Exists(path))
            {
                Console.Error.WriteLine("error: failed to open " + value);
                return null;
            }
            return path;
        }

        /// <summary>
        /// Mono splits a command line the Unix way, where an unquoted backslash escapes the next character, so the project's
        /// "models\x.bin" arrives as "modelsx.bin". Such a value is matched against the files under the working directory with
        /// their separators removed.
        /// </summary>
        private static string WithoutSeparators(string value)
        {
            string root = Environment.CurrentDirectory;
            string wanted = value.Replace("\\", string.Empty).Replace("/", string.Empty);
            foreach (string file in Directory.EnumerateFiles(root, "*", SearchOption.AllDirectories))
            {
                string relative = file.Substring(root.TrimEnd(Path.DirectorySeparatorChar).Length + 1).Replace(Path.DirectorySeparatorChar.ToString(), string.Empty);
                if (string.Equals(relative, wanted, StringComparison.OrdinalIgnoreCase)) return file;
            }
            return null;
        }
    }
}
