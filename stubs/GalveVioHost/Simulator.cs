// Stand-in for the simulator's SDK service: a WCF service on net.tcp://127.0.0.1:8082/SDK that
// serves the data refs and failures of a definitions file (simulator.txt) to GalveVio clients.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Threading;
using GalveVio;

namespace GalveVioHost
{
    class DataRefDefinition
    {
        public Type type;
        public object value;
        public DataRefDescription description;
    }

    [ServiceBehavior(InstanceContextMode = InstanceContextMode.PerSession, ConcurrencyMode = ConcurrencyMode.Multiple)]
    public class Simulator : ISDK
    {
        static readonly Dictionary<string, DataRefDefinition> dataRefs = new Dictionary<string, DataRefDefinition>();
        static readonly List<Failure> failures = new List<Failure>();
        static readonly List<ArmedFailureData> armed = new List<ArmedFailureData>();
        static readonly Dictionary<int, DateTime> due = new Dictionary<int, DateTime>();
        static readonly List<Simulator> sessions = new List<Simulator>();
        static int lastArmedId;
        static bool windshear;

        ISDKCallback callback;
        readonly Dictionary<int, string> channels = new Dictionary<int, string>();

        /// <summary>
        /// Reads the definitions (lines "dataref|name|type|value|writable|description" and
        /// "failure|id|name|description|domain|group") and opens the service.
        /// </summary>
        public static ServiceHost Start(string definitionsFile)
        {
            foreach (var f in File.ReadAllLines(definitionsFile).Select(l => l.Split('|')))
                if (f[0] == "dataref")
                {
                    var type = Type.GetType("System." + f[2]);
                    dataRefs[f[1]] = new DataRefDefinition
                    {
                        type = type,
                        value = Convert.ChangeType(f[3], type, CultureInfo.InvariantCulture),
                        description = new DataRefDescription { Name = f[1], DataType = f[2], CanRead = true, CanWrite = f[4] == "true", Description = f[5] }
                    };
                }
                else if (f[0] == "failure")
                    failures.Add(new Failure { id = f[1], name = f[2], description = f[3], domain = f[4], groupName = f[5] });

            var host = new ServiceHost(typeof(Simulator));
            host.AddServiceEndpoint(typeof(ISDK), new NetTcpBinding(SecurityMode.None) { ReceiveTimeout = TimeSpan.MaxValue }, "net.tcp://127.0.0.1:8082/SDK");
            host.Open();
            new Thread(TriggerArmedFailures) { IsBackground = true }.Start();
            return host;
        }

        /// <summary>
        /// Changes a data ref as the simulator would, and pushes the value to every session that
        /// registered it. False for an unknown name or a value that is not of its type.
        /// </summary>
        public static bool Set(string name, object value)
        {
            DataRefDefinition d;
            if (!dataRefs.TryGetValue(name, out d))
                return false;
            try { d.value = Convert.ChangeType(value, d.type, CultureInfo.InvariantCulture); }
            catch { return false; }
            foreach (var s in Sessions())
                s.Push(name);
            return true;
        }

        static Simulator[] Sessions()
        {
            lock (sessions)
                return sessions.ToArray();
        }

        void Push(string name)
        {
            Dictionary<int, object> updates;
            lock (channels)
                updates = channels.Where(c => c.Value == name).ToDictionary(c => c.Key, c => dataRefs[name].value);
            if (updates.Count > 0)
                Send(() => callback.UpdateDataRefValue(updates));
        }

        void Send(Action push)
        {
            try { push(); }
            catch { lock (sessions) sessions.Remove(this); }  // the client has gone
        }

        static void PushArmedFailures()
        {
            ArmedFailureData[] all;
            lock (armed)
                all = armed.ToArray();
            foreach (var s in Sessions())
                s.Send(() => s.callback.PushArmedFailures(all));
        }

        /// <summary>
        /// An armed failure triggers once the seconds of its condition have passed, at once when it
        /// has none.
        /// </summary>
        static void TriggerArmedFailures()
        {
            while (true)
            {
                Thread.Sleep(200);
                ArmedFailureData[] triggered;
                lock (armed)
                {
                    triggered = armed.Where(a => !a.triggered && due[a.id] <= DateTime.Now).ToArray();
                    foreach (var a in triggered)
                        a.triggered = true;
                }
                if (triggered.Length > 0)
                    PushArmedFailures();
            }
        }

        public void Subscribe()
        {
            callback = OperationContext.Current.GetCallbackChannel<ISDKCallback>();
            lock (sessions)
                sessions.Add(this);
            Send(() => callback.pushAllFailures(failures.ToArray()));
        }

        public object ReadDataRef(string name)
        {
            DataRefDefinition d;
            return dataRefs.TryGetValue(name, out d) ? d.value : null;
        }

        public bool RegisterDataRef(string name, int channel, int interval)
        {
            if (!dataRefs.ContainsKey(name))
                return false;
            lock (channels)
                channels[channel] = name;
            Push(name);
            return true;
        }

        public bool WriteDataRef(int channel, object value)
        {
            string name;
            lock (channels)
                if (!channels.TryGetValue(channel, out name))
                    return false;
            return dataRefs[name].description.CanWrite && Set(name, value);
        }

        public DataRefDescription[] getAllDescriptions()
        {
            return dataRefs.Values.Select(d => d.description).ToArray();
        }

        public int createArmedFailure(string[] failure, FailureCondition failureCondition)
        {
            int id;
            lock (armed)
            {
                id = ++lastArmedId;
                armed.Add(new ArmedFailureData { id = id, failures = failure, condition = failureCondition });
                due[id] = DateTime.Now.AddSeconds(failureCondition?.seconds ?? 0);
            }
            PushArmedFailures();
            return id;
        }

        public void resetArmedFailure(int p)
        {
            lock (armed)
                armed.RemoveAll(a => a.id == p);
            PushArmedFailures();
        }

        public bool createTCASConflict(int distance, int verticalSeparation, int bearing)
        {
            Console.WriteLine("TCAS conflict: distance {0}, vertical separation {1}, bearing {2}", distance, verticalSeparation, bearing);
            return true;
        }

        public bool createWindshear(bool earlyDetection, int passingAltitude)
        {
            Console.WriteLine("windshear: early detection {0}, passing altitude {1}", earlyDetection, passingAltitude);
            return windshear = true;
        }

        public bool windshearArmed()
        {
            return windshear;
        }

        public void clearWindshear()
        {
            Console.WriteLine("windshear cleared");
            windshear = false;
        }

        public bool setUnusualAttitude(float pitch, float roll)
        {
            Console.WriteLine("unusual attitude: pitch {0}, roll {1}", pitch, roll);
            return true;
        }

        public void setSDKPriorityMode(bool priority)
        {
            Console.WriteLine("SDK priority mode: {0}", priority);
        }

        public void Unmatched(Message m) { }
    }
}
