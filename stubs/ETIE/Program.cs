// Stand-in for the ETIE e-file web service of the tax authority: runs the service at the address that
// ETIE.settings.xml names (or the one given as the first argument) until the process is stopped.
using System;
using System.IO;
using System.Threading;

namespace StandIn.ETIE
{
    static class Program
    {
        static void Main(String[] args)
        {
            Service s = new Service(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ETIE.settings.xml"), args.Length > 0 ? args[0] : null);
            s.Start();
            Console.WriteLine("ETIE stand-in listening at {0}", s.Address);
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
