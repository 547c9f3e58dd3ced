// Stand-in of whisper-server.exe: /health, and /inference returning the text that the posted recording carries (its LIST/INFO phrase).
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;

namespace MirobexStandIns
{
    internal static class WhisperServerProgram
    {
        private static int Main(string[] args)
        {
            var options = RuntimeArguments.Parse(args);
            string model = options.ExistingFile("-m");
            if (model == null) return 1;
            var server = new MiniHttpServer("whisper", IPAddress.Parse(options.Get("--host", "127.0.0.1")), options.Port(8080), null, Handle);
            server.Start();
            // The -l value only reaches this banner in this stub, while the real whisper-server
            // uses it as the transcription language.
            Console.WriteLine("whisper-server stand-in on " + server.Port + " (model " + model + ", language " + options.Get("-l", "auto") + ")");
            server.Run();
            return 0;
        }

        private static HttpResponseData Handle(HttpRequestData request)
        {
            if (request.Method == "GET" && request.Path == "/health")
                return HttpResponseData.Json(200, new Dictionary<string, object> { { "status", "ok" } });
            if (request.Method == "POST" && request.Path == "/inference")
            {
                byte[] wav = FilePart(request);
                if (wav == null) return HttpResponseData.Json(400, new Dictionary<string, object> { { "error", "no 'file' field in the multipart form" } });
                try
                {
                    // Here the text comes from WavTranscript.Read and the model named by -m is
                    // never run, while the real whisper-server transcribes the posted audio with
                    // that loaded model.
                    return HttpResponseData.Json(200, new Dictionary<string, object> { { "text", WavTranscript.Read(wav) } });
                }
                catch (InvalidDataException ex)
                {
                    return HttpResponseData.Json(400, new Dictionary<string, object> { { "error", "failed to read the audio: " + ex.Message } });
                }
            }
            return HttpResponseData.Json(404, new Dictionary<string, object> { { "error", "not found" } });
        }

        /// <summary>The bytes of the multipart/form-data part named "file".</summary>
        private static byte[] FilePart(HttpRequestData request)
        {
            string type = request.Header("Content-Type") ?? string.Empty;
            int index = type.IndexOf("boundary=", StringComparison.OrdinalIgnoreCase);
            if (index < 0) return null;
            string boundary = type.Substring(index + 9).Split(';')[0].Trim().Trim('"');
            byte[] delimiter = Encoding.ASCII.GetBytes("--" + boundary);
            byte[] body = request.Body;
            int position = IndexOf(body, delimiter, 0);
            while (position >= 0)
            {
                int partStart = position + delimiter.Length;
                if (partStart + 2 > body.Length || (body[partStart] == '-' && body[partStart + 1] == '-')) return null;
                int headEnd = IndexOf(body, Encoding.ASCII.GetBytes("\r\n\r\n"), partStart);
                int next = IndexOf(body, delimiter, partStart);
                if (headEnd < 0 || next < 0) return null;
                string head = Encoding.UTF8.GetString(body, partStart, headEnd - partStart);
                int dataStart = headEnd + 4;
                int dataEnd = next - 2; // the CRLF before the next delimiter
                if (head.IndexOf("name=file", StringComparison.OrdinalIgnoreCase) >= 0 || head.IndexOf("name=\"file\"", StringComparison.OrdinalIgnoreCase) >= 0)
                {
                    var data = new byte[Math.Max(0, dataEnd - dataStart)];
                    Array.Copy(body, dataStart, data, 0, data.Length);
                    return data;
                }
                position = next;
            }
            return null;
        }

        private static int IndexOf(byte[] haystack, byte[] needle, int start)
        {
            for (int i = start; i <= haystack.Length - needle.Length; i++)
            {
                int j = 0;
                while (j < needle.Length && haystack[i + j] == needle[j]) j++;
                if (j == needle.Length) return i;
            }
            return -1;
        }
    }
}
