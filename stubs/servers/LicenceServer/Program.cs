// Stand-in of the licence activation server (FormRegistration): an HTTP server on this machine that refuses every activation request.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Net;

namespace MirobexStandIns
{
    internal static class LicenceServerProgram
    {
        private static int Main(string[] args)
        {
            string bind = "127.0.0.1";
            int port = -1;
            for (int i = 0; i < args.Length; i++)
            {
                if (args[i] == "--port" && i + 1 < args.Length) port = int.Parse(args[++i], CultureInfo.InvariantCulture);
                else if (args[i] == "--bind" && i + 1 < args.Length) bind = args[++i];
                else port = -1;
            }
            if (port < 0)
            {
                Console.Error.WriteLine("Usage: LicenceServer --port PORT [--bind 127.0.0.1]   (port 0 picks a free one)");
                return 2;
            }

            var server = new MiniHttpServer("licence", IPAddress.Parse(bind), port, null, Refuse);
            server.Start();
            Console.WriteLine("Licence server stand-in (refuses every activation) on http://" + bind + ":" + server.Port + "/");
            server.Run();
            return 0;
        }

        /// <summary>Whatever the path, method, user name or key: no activation, no licence, no key.</summary>
        private static HttpResponseData Refuse(HttpRequestData request)
        {
            return HttpResponseData.Json(403, new Dictionary<string, object>
            {
                { "activated", false },
                { "status", "refused" },
                { "message", "Активация отклонена сервером лицензий." }
            });
        }
    }
}
