// Stand-in of the CAD host program: it does the host's part and no more (see README).
using System;

namespace HostRunner
{
    internal static class Program
    {
        [STAThread]
        private static int Main(string[] args)
        {
            Console.WriteLine("HostRunner: the host stand-in is not written yet.");
            return 0;
        }
    }
}
