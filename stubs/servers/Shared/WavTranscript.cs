// Stand-in helper: the microphone stand-in's recordings carry the spoken phrase in a RIFF LIST/INFO "ICMT" chunk; the recogniser stand-in reads it back.
using System;
using System.IO;
using System.Text;

namespace MirobexStandIns
{
    internal static class WavTranscript
    {
        /// <summary>Appends a LIST/INFO chunk holding the phrase (UTF-8) to a WAVE file and fixes the RIFF size.</summary>
        public static void Attach(string wavPath, string phrase)
        {
            byte[] wav = File.ReadAllBytes(wavPath);
            CheckWave(wav);
            byte[] text = Encoding.UTF8.GetBytes(phrase + "\0");
            int textPadded = text.Length + (text.Length & 1);
            using (var output = new MemoryStream())
            using (var writer = new BinaryWriter(output))
            {
                // espeak-ng may leave a placeholder RIFF size, so the chunks are copied up to the real end of the data.
                int end = ChunksEnd(wav);
                writer.Write(wav, 0, end);
                writer.Write(Encoding.ASCII.GetBytes("LIST"));
                writer.Write(4 + 8 + textPadded);
                writer.Write(Encoding.ASCII.GetBytes("INFO"));
                writer.Write(Encoding.ASCII.GetBytes("ICMT"));
                writer.Write(text.Length);
                writer.Write(text);
                if ((text.Length & 1) == 1) writer.Write((byte)0);
                writer.Flush();
                byte[] result = output.ToArray();
                BitConverter.GetBytes(result.Length - 8).CopyTo(result, 4);
                File.WriteAllBytes(wavPath, result);
            }
        }

        /// <summary>Returns the phrase the recording carries, or an empty string when it has no sound data or no phrase.</summary>
        public static string Read(byte[] wav)
        {
            CheckWave(wav);
            string phrase = string.Empty;
            bool sound = false;
            int offset = 12;
            while (offset + 8 <= wav.Length)
            {
                string id = Encoding.ASCII.GetString(wav, offset, 4);
                int size = BitConverter.ToInt32(wav, offset + 4);
                int body = offset + 8;
                if (size < 0 || body + size > wav.Length) size = wav.Length - body;
                if (id == "data" && size > 0) sound = true;
                if (id == "LIST" && size >= 4 && Encoding.ASCII.GetString(wav, body, 4) == "INFO")
                {
                    int sub = body + 4;
                    while (sub + 8 <= body + size)
                    {
                        string subId = Encoding.ASCII.GetString(wav, sub, 4);
                        int subSize = Math.Min(BitConverter.ToInt32(wav, sub + 4), body + size - sub - 8);
                        if (subId == "ICMT") phrase = Encoding.UTF8.GetString(wav, sub + 8, subSize).TrimEnd('\0');
                        sub += 8 + subSize + (subSize & 1);
                    }
                }
                offset = body + size + (size & 1);
            }
            return sound ? phrase : string.Empty;
        }

        private static int ChunksEnd(byte[] wav)
        {
            int offset = 12;
            while (offset + 8 <= wav.Length)
            {
                int size = BitConverter.ToInt32(wav, offset + 4);
                if (size < 0 || offset + 8 + size > wav.Length) return wav.Length;
                offset += 8 + size + (size & 1);
            }
            return Math.Min(offset, wav.Length);
        }

        private static void CheckWave(byte[] wav)
        {
            if (wav.Length < 12 || Encoding.ASCII.GetString(wav, 0, 4) != "RIFF" || Encoding.ASCII.GetString(wav, 8, 4) != "WAVE")
                throw new InvalidDataException("Not a RIFF/WAVE file.");
        }
    }
}
