// Stand-in of llama-server.exe: /health and /v1/chat/completions behind the Bearer key from --api-key-file; the plan is derived from the request (VoicePlanner).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;

namespace MirobexStandIns
{
    internal static class LlamaServerProgram
    {
        private static string _apiKey;
        private static string _modelName;
        private static int _sequence;

        private static int Main(string[] args)
        {
            var options = RuntimeArguments.Parse(args);
            string model = options.ExistingFile("-m");
            if (model == null) return 1;
            _modelName = Path.GetFileName(model);
            string keyFile = options.Get("--api-key-file", null);
            if (keyFile != null)
            {
                string keyPath = Path.GetFullPath(keyFile.Replace('\\', Path.DirectorySeparatorChar));
                if (!File.Exists(keyPath))
                {
                    Console.Error.WriteLine("error: failed to read the API key file " + keyFile);
                    return 1;
                }
                _apiKey = File.ReadAllText(keyPath, Encoding.UTF8).Trim();
            }
            else
            {
                _apiKey = options.Get("--api-key", null);
            }

            var server = new MiniHttpServer("llama", IPAddress.Parse(options.Get("--host", "127.0.0.1")), options.Port(8080), null, Handle);
            server.Start();
            Console.WriteLine("llama-server stand-in on " + server.Port + " (model " + _modelName + (_apiKey != null ? ", API key required" : string.Empty) + ")");
            server.Run();
            return 0;
        }

        private static HttpResponseData Handle(HttpRequestData request)
        {
            // Unlike llama-server, which answers /health without a key, this stub asks for the
            // Bearer key on /health as well.
            if (_apiKey != null && request.Header("Authorization") != "Bearer " + _apiKey)
                return HttpResponseData.Json(401, Error("Invalid API Key", "authentication_error"));
            if (request.Method == "GET" && request.Path == "/health")
                return HttpResponseData.Json(200, new Dictionary<string, object> { { "status", "ok" } });
            if (request.Method == "POST" && request.Path == "/v1/chat/completions")
                return Complete(request);
            // Other llama-server routes, such as /v1/models, get 404 here.
            return HttpResponseData.Json(404, Error("File Not Found", "not_found_error"));
        }

        private static HttpResponseData Complete(HttpRequestData request)
        {
            object body;
            try
            {
                body = JsonText.Read(Encoding.UTF8.GetString(request.Body));
            }
            catch (ArgumentException ex)
            {
                return HttpResponseData.Json(400, Error("Invalid JSON: " + ex.Message, "invalid_request_error"));
            }
            object[] messages = JsonText.Get(body, "messages") as object[];
            if (messages == null || messages.Length == 0) return HttpResponseData.Json(400, Error("'messages' is required", "invalid_request_error"));

            string system = messages.Where(item => (JsonText.Get(item, "role") as string) == "system").Select(item => JsonText.Get(item, "content") as string).FirstOrDefault();
            string user = messages.Where(item => (JsonText.Get(item, "role") as string) == "user").Select(item => JsonText.Get(item, "content") as string).LastOrDefault() ?? string.Empty;
            var planner = new VoicePlanner(system, JsonText.Get(JsonText.Get(body, "response_format"), "schema"));
            // The plan comes from VoicePlanner's rules, not from the -m model file, which only
            // supplies the reply's default model name.
            string content = JsonText.Write(planner.Plan(VoicePlanner.Utterance(user), VoicePlanner.BridgeCount(user)));

            // These are rough counts instead of llama-server's tokenizer counts: prompt_tokens
            // counts the space-separated pieces of all messages, and completion_tokens is the
            // content length divided by 4, so a 42-character reply counts as 10.
            int promptWords = messages.Sum(item => ((JsonText.Get(item, "content") as string) ?? string.Empty).Split(' ').Length);
            return HttpResponseData.Json(200, new Dictionary<string, object>
            {
                { "id", "chatcmpl-" + (++_sequence) },
                { "object", "chat.completion" },
                { "created", (long)(DateTime.UtcNow - new DateTime(1970, 1, 1)).TotalSeconds },
                { "model", JsonText.Get(body, "model") as string ?? _modelName },
                { "choices", new object[]
                    {
                        new Dictionary<string, object>
                        {
                            { "index", 0 },
                            { "message", new Dictionary<string, object> { { "role", "assistant" }, { "content", content } } },
                            { "finish_reason", "stop" }
                        }
                    } },
                { "usage", new Dictionary<string, object> { { "prompt_tokens", promptWords }, { "completion_tokens", content.Length / 4 }, { "total_tokens", promptWords + content.Length / 4 } } }
            });
        }

        private static Dictionary<string, object> Error(string message, string type)
        {
            return new Dictionary<string, object> { { "error", new Dictionary<string, object> { { "message", message }, { "type", type } } } };
        }
    }
}
