// Stand-in for the pilot client as a plug-in host: loads the plug-ins in Plugins/ beside it, then
// raises one broker event for each line typed; the end of input ends the session.
using System;
using System.IO;
using System.Reflection;
using Metacraft.Vatsim.Vpilot.Plugins;

namespace vPilotHost
{
    static class Program
    {
        static void Main()
        {
            var broker = new Broker();
            foreach (var dll in Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Plugins"), "*.dll"))
                foreach (var type in Assembly.LoadFrom(dll).GetTypes())
                    if (typeof(IPlugin).IsAssignableFrom(type))
                    {
                        var plugin = (IPlugin)Activator.CreateInstance(type);
                        plugin.Initialize(broker);
                        Console.WriteLine("loaded plug-in " + plugin.Name);
                    }

            string line;
            while ((line = Console.ReadLine()) != null)
                try { broker.Raise(line); }
                catch (Exception ex) { Console.WriteLine("bad line: " + ex.Message); }
            broker.Raise("sessionend");
        }
    }
}
