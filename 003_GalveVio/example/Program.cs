// Uses the SDK service at HOST: lists the data refs and failures, reads and watches the first
// data ref, writes NAME=VALUE, arms a failure that triggers after 2 s and resets it, and makes
// the TCAS, windshear, attitude and priority calls.
//   GalveVio.Example.exe HOST NAME=VALUE
using System;
using System.Linq;
using System.Threading;
using GalveVio;

static class Program
{
    static void Main(string[] args)
    {
        var connection = new GalbeRiaConnect();
        connection.Connect(args[0]);
        Thread.Sleep(500);  // the failure list arrives just after the connect

        var descriptions = connection.getDataRefDescriptions().ToArray();
        foreach (var d in descriptions)
            Console.WriteLine("dataref {0} {1} {2}: {3}", d.Name, d.DataType, d.CanWrite ? "rw" : "r", d.Description);
        foreach (var f in connection.getFailures())
            Console.WriteLine("failure {0} {1} ({2}/{3}): {4}", f.id, f.name, f.domain, f.groupName, f.description);

        Console.WriteLine("read {0} = {1}", descriptions[0].Name, connection.ReadDataRef(descriptions[0].Name));
        var watched = new DataRef(descriptions[0].Name, connection);
        watched.onDataChange += d => Console.WriteLine("change {0} = {1}", d.name, d.value);

        var write = args[1].Split('=');
        var type = Type.GetType("System." + descriptions.First(d => d.Name == write[0]).DataType);
        new DataRef(write[0], connection).value = Convert.ChangeType(write[1], type);
        Console.WriteLine("wrote {0}, read back {1}", args[1], connection.ReadDataRef(write[0]));

        ArmedFailure.onNew += a => Console.WriteLine("armed failure new: {0}", a.failures[0].name);
        var armed = ArmedFailure.Create(new FailureCondition { time = DateTime.Now.AddSeconds(2) }, connection.getFailures().First());
        armed.onTrigger += a => Console.WriteLine("armed failure triggered");
        armed.onRemove += a => Console.WriteLine("armed failure removed");
        Thread.Sleep(3000);
        armed.Reset();
        Thread.Sleep(1000);

        Console.WriteLine("TCAS conflict: {0}", connection.createTCASConflict(5, 300, 90));
        Console.WriteLine("windshear: {0}, armed {1}", connection.createWindshear(true, 1500), connection.windshearArmed());
        connection.clearWindshear();
        Console.WriteLine("windshear cleared, armed {0}", connection.windshearArmed());
        Console.WriteLine("unusual attitude: {0}", connection.setUnusualAttitude(30, 60));
        connection.setSDKPriorityMode(true);
        Environment.Exit(0);  // WCF's channel threads would keep the process up
    }
}
