// Starts the SDK service stand-in with a definitions file (simulator.txt beside it by default);
// a typed line "set NAME VALUE" changes a data ref as the simulator would. End of input stops it.
using System;
using System.IO;

namespace GalveVioHost
{
    static class Program
    {
        static void Main(string[] args)
        {
            var host = Simulator.Start(args.Length > 0 ? args[0] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "simulator.txt"));
            Console.WriteLine("SDK service at " + host.Description.Endpoints[0].Address);
            string line;
            while ((line = Console.ReadLine()) != null)
            {
                var p = line.Split(new[] { ' ' }, 3);
                Console.WriteLine(p.Length == 3 && p[0] == "set" && Simulator.Set(p[1], p[2]) ? "ok" : "use: set NAME VALUE (a known data ref, a value of its type)");
            }
            host.Abort();
        }
    }
}
