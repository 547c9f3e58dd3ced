// Stand-in helper: a small HTTP/1.1 server (optionally over TLS 1.2) shared by the stand-ins of the outside servers.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;

namespace MirobexStandIns
{
    internal sealed class HttpRequestData
    {
        public string Method;
        public string Path;
        public string Query;
        public readonly Dictionary<string, string> Headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        public byte[] Body = new byte[0];

        public string Header(string name)
        {
            string value;
            return Headers.TryGetValue(name, out value) ? value : null;
        }
    }

    internal sealed class HttpResponseData
    {
        public int Status = 200;
        public string ContentType = "application/json; charset=utf-8";
        public byte[] Body = new byte[0];

        public static HttpResponseData Text(int status, string contentType, string text)
        {
            return new HttpResponseData { Status = status, ContentType = contentType, Body = new UTF8Encoding(false).GetBytes(text) };
        }

        public static HttpResponseData Json(int status, object value)
        {
            return Text(status, "application/json; charset=utf-8", JsonText.Write(value));
        }
    }

    /// <summary>Accepts connections on one address and port and answers every request with the handler's response, then closes the connection.</summary>
    internal sealed class MiniHttpServer
    {
        private const int MaxHeaderBytes = 65536;
        private const int MaxBodyBytes = 64 * 1024 * 1024;
        private readonly TcpListener _listener;
        private readonly X509Certificate2 _certificate;
        private readonly Func<HttpRequestData, HttpResponseData> _handler;
        private readonly string _name;

        public MiniHttpServer(string name, IPAddress address, int port, X509Certificate2 certificate, Func<HttpRequestData, HttpResponseData> handler)
        {
            _name = name;
            _listener = new TcpListener(address, port);
            _certificate = certificate;
            _handler = handler;
        }

        public int Port { get { return ((IPEndPoint)_listener.LocalEndpoint).Port; } }

        public void Start()
        {
            _listener.Start();
        }

        /// <summary>Serves until the process ends.</summary>
        public void Run()
        {
            while (true)
            {
                TcpClient client = _listener.AcceptTcpClient();
                var thread = new Thread(() => Serve(client)) { IsBackground = true };
                thread.Start();
            }
        }

        private void Serve(TcpClient client)
        {
            try
            {
                using (client)
                {
                    client.ReceiveTimeout = 30000;
                    client.SendTimeout = 30000;
                    Stream stream = client.GetStream();
                    if (_certificate != null)
                    {
                        var ssl = new SslStream(stream, false);
                        ssl.AuthenticateAsServer(_certificate, false, SslProtocols.Tls12, false);
                        stream = ssl;
                    }
                    using (stream)
                    {
                        HttpRequestData request = ReadRequest(stream);
                        if (request == null) return;
                        HttpResponseData response;
                        try
                        {
                            response = _handler(request);
                        }
                        catch (Exception ex)
                        {
                            Log("handler failed: " + ex);
                            response = HttpResponseData.Json(500, new Dictionary<string, object> { { "error", ex.Message } });
                        }
                        Log(request.Method + " " + request.Path + " -> " + response.Status + " (" + response.Body.Length + " bytes)");
                        WriteResponse(stream, response, request.Method == "HEAD");
                    }
                }
            }
            catch (Exception ex)
            {
                Log("connection failed: " + ex.GetType().Name + ": " + ex.Message);
            }
        }

        private void Log(string text)
        {
            Console.Error.WriteLine(DateTime.Now.ToString("HH:mm:ss", CultureInfo.InvariantCulture) + " [" + _name + "] " + text);
        }

        private static HttpRequestData ReadRequest(Stream stream)
        {
            var head = new MemoryStream();
            uint lastFour = 0;
            while (lastFour != 0x0D0A0D0A)
            {
                int value = stream.ReadByte();
                if (value < 0) return null;
                head.WriteByte((byte)value);
                if (head.Length > MaxHeaderBytes) throw new InvalidDataException("Request head too large.");
                lastFour = (lastFour << 8) | (uint)value;
            }
            string[] lines = Encoding.ASCII.GetString(head.ToArray()).Split(new[] { "\r\n" }, StringSplitOptions.None);
            string[] first = lines[0].Split(' ');
            if (first.Length < 3) throw new InvalidDataException("Bad request line.");
            var request = new HttpRequestData { Method = first[0].ToUpperInvariant() };
            string target = first[1];
            int queryIndex = target.IndexOf('?');
            request.Path = queryIndex < 0 ? target : target.Substring(0, queryIndex);
            request.Query = queryIndex < 0 ? string.Empty : target.Substring(queryIndex + 1);
            for (int i = 1; i < lines.Length; i++)
            {
                int colon = lines[i].IndexOf(':');
                if (colon <= 0) continue;
                request.Headers[lines[i].Substring(0, colon).Trim()] = lines[i].Substring(colon + 1).Trim();
            }

            string expect = request.Header("Expect");
            if (expect != null && expect.Equals("100-continue", StringComparison.OrdinalIgnoreCase))
            {
                byte[] proceed = Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue\r\n\r\n");
                stream.Write(proceed, 0, proceed.Length);
                stream.Flush();
            }

            string transfer = request.Header("Transfer-Encoding");
            string length = request.Header("Content-Length");
            if (transfer != null && transfer.IndexOf("chunked", StringComparison.OrdinalIgnoreCase) >= 0)
            {
                request.Body = ReadChunked(stream);
            }
            else if (length != null)
            {
                long count = long.Parse(length, CultureInfo.InvariantCulture);
                if (count < 0 || count > MaxBodyBytes) throw new InvalidDataException("Request body too large.");
                request.Body = ReadExactly(stream, (int)count);
            }
            return request;
        }

        private static byte[] ReadChunked(Stream stream)
        {
            var body = new MemoryStream();
            while (true)
            {
                string sizeLine = ReadLine(stream);
                int semicolon = sizeLine.IndexOf(';');
                if (semicolon >= 0) sizeLine = sizeLine.Substring(0, semicolon);
                int size = int.Parse(sizeLine.Trim(), NumberStyles.HexNumber, CultureInfo.InvariantCulture);
                if (size == 0)
                {
                    while (ReadLine(stream).Length > 0) { }
                    return body.ToArray();
                }
                if (body.Length + size > MaxBodyBytes) throw new InvalidDataException("Request body too large.");
                byte[] chunk = ReadExactly(stream, size);
                body.Write(chunk, 0, chunk.Length);
                ReadLine(stream);
            }
        }

        private static string ReadLine(Stream stream)
        {
            var line = new StringBuilder();
            while (true)
            {
                int value = stream.ReadByte();
                if (value < 0) throw new EndOfStreamException();
                if (value == '\n') return line.ToString().TrimEnd('\r');
                line.Append((char)value);
            }
        }

        private static byte[] ReadExactly(Stream stream, int count)
        {
            var buffer = new byte[count];
            int offset = 0;
            while (offset < count)
            {
                int read = stream.Read(buffer, offset, count - offset);
                if (read <= 0) throw new EndOfStreamException();
                offset += read;
            }
            return buffer;
        }

        private static void WriteResponse(Stream stream, HttpResponseData response, bool headOnly)
        {
            var head = new StringBuilder();
            head.Append("HTTP/1.1 ").Append(response.Status.ToString(CultureInfo.InvariantCulture)).Append(' ').Append(Reason(response.Status)).Append("\r\n");
            head.Append("Content-Type: ").Append(response.ContentType).Append("\r\n");
            head.Append("Content-Length: ").Append(response.Body.Length.ToString(CultureInfo.InvariantCulture)).Append("\r\n");
            head.Append("Cache-Control: no-store\r\n");
            // Each connection carries only one request: the reply always announces Connection:
            // close and Serve reads no second request. This differs from the HTTP/1.1 default of
            // persistent connections, so a client has to open a new connection for every request.
            head.Append("Connection: close\r\n\r\n");
            byte[] headBytes = Encoding.ASCII.GetBytes(head.ToString());
            stream.Write(headBytes, 0, headBytes.Length);
            if (!headOnly) stream.Write(response.Body, 0, response.Body.Length);
            stream.Flush();
        }

        private static string Reason(int status)
        {
            switch (status)
            {
                case 200: return "OK";
                case 400: return "Bad Request";
                case 401: return "Unauthorized";
                case 403: return "Forbidden";
                case 404: return "Not Found";
                case 405: return "Method Not Allowed";
                // Only the listed codes get their standard reason phrase. Any other code below 500
                // goes out with the generic word Status, so a 302 is sent as "302 Status" rather
                // than "302 Found". Every code from 500 up is sent as Server Error.
                default: return status >= 500 ? "Server Error" : "Status";
            }
        }
    }
}
