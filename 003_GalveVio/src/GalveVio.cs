/*
 * A client library that talks to a simulator host over a duplex WCF net.tcp session: it reads and
 * writes named values, lists failures, arms them, and starts scenarios such as traffic conflicts
 * and windshear. GalbeRiaConnect owns the channel and a background guard thread. That thread
 * reconnects while disconnected, wakes at least every 500 ms, and drains queues that the host
 * callbacks fill. DataRef objects register with a connection and receive a channel number, and the
 * host later pushes values keyed by that number. Armed failures are reconciled against each full
 * list the host pushes, and onNew, onTrigger and onRemove fire from that reconciliation.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

using System.ServiceModel;
using System.Runtime.Serialization;

namespace GalveVio
{
    public enum DataRefStateEnum { Initializing, Error, Valid };
    public delegate void ArmedFailureEventDelegate(ArmedFailure armedFailure);

    /// <summary>
    /// A live named value bound to one connection. Constructing it registers it, and it becomes
    /// readable once the host accepts the registration.
    /// </summary>
    public class DataRef : IDisposable
    {
        public delegate void onDataChangeDelegate(DataRef dataRef);

        /// <summary>
        /// Holds the last value pushed by the host or written locally. Before the state is Valid it
        /// is not returned.
        /// </summary>
        private object _value;

        protected GalbeRiaConnect connection;
        public object value
        {
            // Throws DataRefNotReady while the state is Initializing or Error, so callers must
            // wait for registration to succeed.
            get
            {
                if (DataRefState != DataRefStateEnum.Valid)
                    throw new DataRefNotReady();

                return _value;
            }
            // The local value changes and onDataChange fires before the host write is attempted. A
            // write that fails or throws becomes false, which surfaces here as InvalidData after
            // the local update.
            set
            {
                updateFromSystem(value);
                if (!connection.writeDataRef(this.channel, value))
                    throw new InvalidData();
            }
        }

        /// <summary>
        /// Called from the guard thread for pushed updates, and from the setter on the caller's
        /// thread, so onDataChange handlers can run on either thread.
        /// </summary>
        internal void updateFromSystem(object newValue)
        {
            _value = newValue;
            if (onDataChange != null)
                onDataChange(this);
        }

        /// <summary>
        /// Set by registerAtHost: Valid when the host accepts the name, Error when it refuses. An
        /// exception during registration leaves it unchanged.
        /// </summary>
        public DataRefStateEnum DataRefState { get; internal set; }
        public string name { get; set; }
        /// <summary>
        /// Assigned by GalbeRiaConnect.Register and used as the key in the host's update
        /// dictionaries.
        /// </summary>
        internal int channel;
        public int interval { get; private set; }

        /// <summary>
        /// Uses an interval of 1000, passed unchanged to the host's RegisterDataRef.
        /// </summary>
        public DataRef(string name, GalbeRiaConnect connection)
            : this(name, 1000, connection)
        { }

        /// <summary>
        /// Fields are set before Register because Register may immediately send name, channel and
        /// interval to the host.
        /// </summary>
        public DataRef(string name, int interval, GalbeRiaConnect connection)
        {
            this.name = name;
            this.connection = connection;
            this.interval = interval;
            this.DataRefState = DataRefStateEnum.Initializing;
            connection.Register(this);
        }

        /// <summary>
        /// Removes the value only from the local table. Later host updates for its channel are then
        /// ignored.
        /// </summary>
        public void Dispose()
        {
            connection.unRegister(this);
        }

        public event onDataChangeDelegate onDataChange;
    }

    /// <summary>
    /// Typed view of a DataRef. It hides the base value, so a reference typed as plain DataRef
    /// still sees the object property.
    /// </summary>
    public class DataRef<T> : DataRef
    {
        public DataRef(string name, GalbeRiaConnect connection)
            : base(name, connection)
        { }

        public DataRef(string name, int interval, GalbeRiaConnect connection)
            : base(name, interval, connection)
        { }

        new public T value
        {
            get
            {
                // An unboxing cast, so a stored value of a different type throws
                // InvalidCastException here.
                return (T)base.value;
            }
            set
            {
                base.value = value;
            }
        }
    }

    /// <summary>
    /// An entry of the host's failure catalogue, received through pushAllFailures.
    /// </summary>
    [DataContract]
    public class Failure
    {
        [DataMember] public string id;
        [DataMember] public string name { get; set; }
        [DataMember] public string description { get; set; }
        [DataMember] public string domain { get; set; }
        [DataMember] public string groupName { get; set; }
        [DataMember] public string groupMember { get; set; }

        /// <summary>
        /// Back-reference set in pushAllFailures. ArmedFailure.Create uses it to reach the
        /// connection.
        /// </summary>
        internal GalbeRiaConnect host;

        /// <summary>
        /// Arms just this failure, with no condition.
        /// </summary>
        public ArmedFailure Activate()
        {
            return ArmedFailure.Create(this);
        }
    }

    /// <summary>
    /// Optional trigger condition sent with an armed failure. Unset nullable fields are sent as
    /// null.
    /// </summary>
    [DataContract]
    public class FailureCondition
    {
        public enum ThresholdTypeEnum { Below, Above };

        [DataMember] public ThresholdTypeEnum altitudeThreshold;
        [DataMember] public int? altitude;
        [DataMember] public int? speed;
        [DataMember] public DateTime? time;
        [DataMember] public int? seconds;

        /// <summary>
        /// Converts an absolute time into seconds from now, truncated toward zero. For example, a
        /// time 90.7 s ahead gives 90, and a past time gives a negative count.
        /// </summary>
        internal void setSeconds()
        {
            if (time.HasValue)
                seconds = (int)time.Value.Subtract(DateTime.Now).TotalSeconds;
        }
    }

    /// <summary>
    /// Wire form of one armed failure in a host push. It carries failure ids, not Failure objects.
    /// </summary>
    [DataContract]
    public class ArmedFailureData
    {
        [DataMember] public int id;
        [DataMember] public string[] failures;
        [DataMember] public bool triggered;
        [DataMember] public FailureCondition condition;
    }

    /// <summary>
    /// Client-side handle for a failure group armed on the host, identified by the host-assigned
    /// id.
    /// </summary>
    public class ArmedFailure
    {
        public event ArmedFailureEventDelegate onRemove;
        public event ArmedFailureEventDelegate onTrigger;
        /// <summary>
        /// Static, so it fires for armed failures created through any connection.
        /// </summary>
        public static event ArmedFailureEventDelegate onNew;

        private GalbeRiaConnect connection;
        internal int id;
        private bool _isTriggered;
        public Failure[] failures;

        /// <summary>
        /// Called after the entry has left the connection's table, so isAlive is already false when
        /// onRemove handlers run.
        /// </summary>
        internal void doRemove()
        {
            isAlive = false;
            if (onRemove != null)
                onRemove(this);
        }

        public bool isAlive { get; private set; }
        public FailureCondition condition { get; private set; }

        /// <summary>
        /// True once the host reports the failure as triggered.
        /// </summary>
        public bool isActive
        {
            get { return _isTriggered; }
            // onTrigger fires only on a false-to-true change and before the field is updated. Its
            // handlers therefore still read isActive as false.
            internal set
            {
                if (value == _isTriggered)
                    return;

                if (value && onTrigger != null)
                    onTrigger(this);
                _isTriggered = value;
            }
        }

        /// <summary>
        /// The connection is taken from failures[0].host, which pushAllFailures sets; the other
        /// elements' hosts are not consulted. An empty or null array is rejected up front.
        /// </summary>
        public static ArmedFailure Create(FailureCondition condition, Failure[] failures)
        {
            if(failures == null || failures.Length == 0)
                throw new ArgumentException("List of failures should contain at least one failure.");

            return failures[0].host.createArmedFailure(condition, failures);
        }

        public static ArmedFailure Create(FailureCondition condition, Failure failures)
        {
            return Create(condition, new[] { failures });
        }

        /// <summary>
        /// The isActive assignment here cannot raise onTrigger, because a new object has no
        /// subscribers yet.
        /// </summary>
        internal ArmedFailure(int id, GalbeRiaConnect connection, FailureCondition condition, bool isActive)
        {
            this.id = id;
            this.condition = condition;
            this.isActive = isActive;
            this.isAlive = true;
            this.connection = connection;

            // Rebuilds the absolute time from the relative seconds. For example, seconds = 30
            // gives time = now + 30 s. This also overwrites the caller's own condition object when
            // it came from createArmedFailure.
            if (condition != null && condition.seconds.HasValue)
                condition.time = DateTime.Now.AddSeconds(condition.seconds.Value);
        }

        public static ArmedFailure Create(Failure[] failures)
        {
            return Create(null, failures);
        }

        public static ArmedFailure Create(Failure failures)
        {
            return Create(null, new[] { failures });
        }

        /// <summary>
        /// Sends a one-way reset request. Local removal happens only when a later host push omits
        /// this id.
        /// </summary>
        public void Reset()
        {
            connection.resetArmedFailure(this);
        }

        /// <summary>
        /// Raises the static onNew event for a failure that has just been added to a connection's
        /// table.
        /// </summary>
        internal void notify()
        {
            if(onNew != null)
                onNew(this);
        }
    }

    [DataContract]
    public class DataRefDescription
    {
        [DataMember]
        public string Name { get; set; }

        [DataMember]
        public string Description { get; set; }

        [DataMember]
        public bool CanRead { get; set; }

        [DataMember]
        public bool CanWrite { get; set; }

        [DataMember]
        public string DataType { get; set; }
    }

    /// <summary>
    /// Session-based service contract. Each call goes through the channel that doConnect builds,
    /// and callbacks arrive through ISDKCallback.
    /// </summary>
    [ServiceContract(SessionMode = SessionMode.Required, CallbackContract = typeof(ISDKCallback))]
    public interface ISDK
    {
        [OperationContract]
        void Subscribe();

        [OperationContract]
        object ReadDataRef(string name);

        [OperationContract]
        bool RegisterDataRef(string name, int channel, int interval);

        [OperationContract]
        bool WriteDataRef(int channel, object value);

        [OperationContract]
        DataRefDescription[] getAllDescriptions();

        [OperationContract]
        int createArmedFailure(string[] failure, FailureCondition failureCondition);

        [OperationContract(IsOneWay=true)]
        void resetArmedFailure(int p);

        [OperationContract]
        bool createTCASConflict(int distance, int verticalSeparation, int bearing);

        [OperationContract]
        bool createWindshear(bool earlyDetection, int passingAltitude);

        [OperationContract]
        bool setUnusualAttitude(float pitch, float roll);

        [OperationContract]
        void clearWindshear();

        [OperationContract]
        bool windshearArmed();

        [OperationContract]
        void setSDKPriorityMode(bool priority);
    }

    /// <summary>
    /// Base of this library's errors. The inner-exception constructor passes a null message, so the
    /// default message applies.
    /// </summary>
    class GalbeRiaException : Exception
    {
        public GalbeRiaException()
        {
        }

        public GalbeRiaException(Exception inner)
            : base(null, inner)
        { }
    }

    class NotConnectedException : GalbeRiaException
    {
        internal NotConnectedException()
        { }

        internal NotConnectedException(Exception inner)
            : base(inner)
        {}
    }

    class DataRefNotFoundException : GalbeRiaException
    {
        public DataRefNotFoundException()
        { }
    }

    class DataRefNotReady : GalbeRiaException
    {
        public DataRefNotReady()
        { }
    }

    class InvalidData : GalbeRiaException
    {
        public InvalidData()
        { }
    }

    /// <summary>
    /// Callbacks the host invokes on GalbeRiaConnect. The two one-way pushes do not wait for client
    /// processing.
    /// </summary>
    public interface ISDKCallback
    {
        [OperationContract]
        void UpdateDataRefValue(Dictionary<int, object> updates);

        [OperationContract(IsOneWay = true)]
        void PushArmedFailures(ArmedFailureData[] failure);

        [OperationContract(IsOneWay = true)]
        void pushAllFailures(Failure[] failures);
    }

    /// <summary>
    /// Callbacks are not marshalled to a synchronization context. Updates are queued instead and
    /// applied on the guard thread.
    /// </summary>
    [CallbackBehavior(UseSynchronizationContext = false)]
    public class GalbeRiaConnect : IDisposable, ISDKCallback
    {
        bool disposed;
        Thread guardThread;
        string connectURL;
        ISDK host;
        public bool isConnected { get; private set; }
        /// <summary>
        /// Maps channel number to DataRef. It is locked on every access because callbacks, the
        /// guard thread and callers all touch it.
        /// </summary>
        Dictionary<int, DataRef> dataRefs = new Dictionary<int, DataRef>();
        Dictionary<int, ArmedFailure> armedFailures = new Dictionary<int, ArmedFailure>();
        /// <summary>
        /// Each element is a full snapshot of armed failures, and only the newest is applied.
        /// </summary>
        Queue<ArmedFailureData[]> newArmedFailuresQueue = new Queue<ArmedFailureData[]>();
        /// <summary>
        /// Catalogue from the last pushAllFailures. It stays empty until the host sends one.
        /// </summary>
        Failure[] failures = new Failure[0];
        /// <summary>
        /// Next channel number. It only increases, so channels are not reused after unRegister.
        /// </summary>
        int count;

        /// <summary>
        /// Signalled by callbacks so the guard thread drains the queues without waiting out its 500
        /// ms timeout.
        /// </summary>
        AutoResetEvent workLock = new AutoResetEvent(false);
        /// <summary>
        /// Serialises Connect and the guard's reconnect attempts so that two channels are not built
        /// at once.
        /// </summary>
        Object connectLock = new object();
        Queue<Dictionary<int, object>> dataRefUpdates = new Queue<Dictionary<int, object>>();
                        
        /// <summary>
        /// The background thread starts here but does nothing until Connect stores a URL. Being a
        /// background thread, it does not keep the process alive.
        /// </summary>
        public GalbeRiaConnect()
        {
            guardThread = new Thread(guard);
            guardThread.IsBackground = true;
            guardThread.Name = "GalberiaConnect guard";
            guardThread.Start();
        }

        /// <summary>
        /// Connects synchronously to the local machine.
        /// </summary>
        public void Connect()
        {
            Connect("127.0.0.1");
        }

        /// <summary>
        /// With synchronous = false only the URL is stored, and the guard thread connects on its
        /// next pass. A synchronous failure is wrapped in NotConnectedException, and the guard
        /// keeps retrying afterwards.
        /// </summary>
        public void Connect(string host, bool synchronous = true)
        {
            lock (connectLock)
            {
                this.connectURL = "net.tcp://" + host + ":8082/SDK";

                if (synchronous)
                {
                    try
                    {
                        doConnect();
                    }
                    catch (Exception ex)
                    {
                        throw new NotConnectedException(ex);
                    }
                }
            }
        }
        /// <summary>
        /// Runs until Dispose sets disposed. Connection errors are swallowed and retried on the
        /// next pass.
        /// </summary>
        void guard()
        {
            while (!disposed)
            {
                lock (connectLock)
                {
                    if (!isConnected && this.connectURL != null)
                        try
                        {
                            doConnect();
                        }
                        catch { }
                }

                // Waits up to 500 ms or until a callback signals. Queue processing follows, so all
                // pushed events fire on this thread.
                workLock.WaitOne(500);
                processNewArmedFailures();
                processDataRefUpdates();
            }
        }

        public delegate void connectionChangedDelegate();
        public event connectionChangedDelegate onConnect;
        public event connectionChangedDelegate onDisconnect;

        /// <summary>
        /// Throws if any step fails, and then isConnected stays false.
        /// </summary>
        private void doConnect()
        {
            NetTcpBinding binding = new NetTcpBinding(SecurityMode.None);
            binding.MaxReceivedMessageSize = 512000;
            // An unlimited receive timeout keeps an idle session from being closed by the binding.
            binding.ReceiveTimeout = TimeSpan.MaxValue;
            binding.ReaderQuotas.MaxArrayLength = int.MaxValue;
            binding.ReaderQuotas.MaxBytesPerRead = int.MaxValue;
            // The channel of a faulted connection or a failed try is released before the next.
            if (this.host != null)
                ((ICommunicationObject)this.host).Abort();
            // Passing this as the callback instance routes host pushes to this object's
            // ISDKCallback methods.
            this.host = new DuplexChannelFactory<ISDK>(this,
                binding,
                new EndpointAddress(connectURL))
            .CreateChannel();
            host.Subscribe();
            ((ICommunicationObject)this.host).Faulted += new EventHandler(faulted);

            // Re-registers every known DataRef with its existing channel. After a reconnect,
            // values resume under the same numbers and states are refreshed.
            lock (dataRefs)
                foreach (var dataRef in dataRefs.Values)
                    registerAtHost(dataRef);

            // Set only after Subscribe and all registrations succeed. onConnect then runs on the
            // connecting thread while connectLock is held.
            isConnected = true;

            if (onConnect != null)
                onConnect();
        }

        /// <summary>
        /// Marks the session as lost, so the guard thread rebuilds it on its next pass. DataRef
        /// states keep their last values.
        /// </summary>
        private void faulted(object sender, EventArgs e)
        {
            this.isConnected = false;

            if (onDisconnect != null)
                onDisconnect();
        }

        /// <summary>
        /// The guard loop ends after its current pass, and the open channel is aborted.
        /// </summary>
        public void Dispose()
        {
            disposed = true;
            if (host != null)
                ((ICommunicationObject)host).Abort();
        }


        /// <summary>
        /// The channel is assigned under the lock so concurrent constructions get distinct numbers.
        /// While disconnected, the DataRef stays Initializing until doConnect registers it.
        /// </summary>
        internal void Register(DataRef dataRef)
        {
            lock (dataRefs)
            {
                dataRef.channel = count++;
                dataRefs[dataRef.channel] = dataRef;
            }
            if (isConnected)
                registerAtHost(dataRef);
        }

        /// <summary>
        /// Host errors are swallowed, leaving the state as it was.
        /// </summary>
        bool registerAtHost(DataRef dataRef)
        {
            try
            {
                dataRef.DataRefState = host.RegisterDataRef(dataRef.name, dataRef.channel, dataRef.interval) ?
                                                DataRefStateEnum.Valid : DataRefStateEnum.Error;
            }
            catch { }
            return false;
        }

        internal void unRegister(DataRef dataRef)
        {
            lock (dataRefs)
                dataRefs.Remove(dataRef.channel);
        }

        #region sync methods

        /// <summary>
        /// One-off read by name through the host. Any call failure or a null result is reported as
        /// DataRefNotFoundException.
        /// </summary>
        public object ReadDataRef(string name)
        {
            if (!isConnected)
                throw new NotConnectedException();

            object result = null;
            try
            {
                result = host.ReadDataRef(name);
            }
            catch { }
            if (result == null)
                throw new DataRefNotFoundException();

            return result;
        }

        /// <summary>
        /// Runs on a WCF thread. It only queues the update and wakes the guard.
        /// </summary>
        public void UpdateDataRefValue(Dictionary<int, object> updates)
        {
            lock (dataRefUpdates)
                dataRefUpdates.Enqueue(updates);
            workLock.Set();
        }

        /// <summary>
        /// Swaps the queue out under its lock so callbacks are not blocked while handlers run.
        /// </summary>
        void processDataRefUpdates()
        {
            Dictionary<int, object>[] updates;
            lock (dataRefUpdates)
            {
                updates = dataRefUpdates.ToArray();
                dataRefUpdates.Clear();
            }

            // Batches are applied in arrival order, so a later value for the same channel wins.
            // Each entry fires onDataChange, and handlers run outside the dataRefs lock.
            foreach (var update in updates)
                foreach (var d in update)
                {
                    DataRef dataRef;
                    lock (dataRefs)
                        dataRefs.TryGetValue(d.Key, out dataRef);
                    if (dataRef != null)
                        dataRef.updateFromSystem(d.Value);
                }

        }

        /// <summary>
        /// Any exception from the host becomes false.
        /// </summary>
        internal bool writeDataRef(int channel, object value)
        {
            try
            {
                return host.WriteDataRef(channel, value);
            }
            catch { }

            return false;
        }

        /// <summary>
        /// Host errors are reported as NotConnectedException as well.
        /// </summary>
        public IEnumerable<DataRefDescription> getDataRefDescriptions()
        {
            if (isConnected)
                try
                {
                    return host.getAllDescriptions();
                }
                catch { }

            throw new NotConnectedException();
        }

        /// <summary>
        /// Returns the cached catalogue array itself, not a copy.
        /// </summary>
        public IEnumerable<Failure> getFailures()
        {
            if (isConnected)
                return failures;

            throw new NotConnectedException();
        }

        /// <summary>
        /// The call is made only when connected, and its failures are ignored.
        /// </summary>
        public void setSDKPriorityMode(bool priority)
        {
            if (!isConnected)
                throw new NotConnectedException();

            try
            {
                host.setSDKPriorityMode(priority);
            }
            catch { }
        }

        /// <summary>
        /// Returns a copy, so the caller can enumerate it while pushes change the table.
        /// </summary>
        public IEnumerable<ArmedFailure> getArmedFailures()
        {            
            lock (armedFailures)
                return armedFailures.Values.ToArray();
        }

        /// <summary>
        /// Each push is a complete list. For example, a local table {1, 2} and a push [2, 3] add 3
        /// (onNew), update 2, and remove 1 (onRemove).
        /// </summary>
        void processNewArmedFailures()
        {
            if (newArmedFailuresQueue.Count() == 0)
                    return;

            ArmedFailureData[] newData;
            lock (newArmedFailuresQueue)
            {
                // Earlier queued snapshots are superseded by the newest and dropped.
                newData = newArmedFailuresQueue.Last();
                newArmedFailuresQueue.Clear();
            }

            var newKeys = newData.Select(d => d.id).ToArray();

            var added = new List<ArmedFailure>();
            var removed = new List<ArmedFailure>();

            foreach (var af in newData)
            {
                lock (armedFailures)
                {
                    // Resolves ids against the current catalogue. Ids missing from it are dropped
                    // silently.
                    Failure[] failures = this.failures.Where(f => af.failures.Contains(f.id)).ToArray();
                    if (!armedFailures.ContainsKey(af.id))
                    {
                        var newAF = armedFailures[af.id] = new ArmedFailure(af.id, this, af.condition, af.triggered);
                        newAF.failures = failures;
                        added.Add(newAF);
                    }
                    else
                    {
                        // May fire onTrigger while the armedFailures lock is held.
                        armedFailures[af.id].isActive = af.triggered;
                        armedFailures[af.id].failures = failures;
                    }
                }
            }
            
            // Entries absent from the snapshot are removed. The keys are copied first because the
            // dictionary is modified in the loop.
            lock (armedFailures)
                foreach (var key in armedFailures.Keys.Where(k => !newKeys.Contains(k)).ToArray())
                {
                    removed.Add(armedFailures[key]);
                    armedFailures.Remove(key);
                }
            
            
            // Events fire after the locks are released: additions first, then removals.
            foreach (var af in added)
                af.notify();

            foreach (var af in removed)
                af.doRemove();
        }

        /// <summary>
        /// One-way callback. It only queues the snapshot and wakes the guard.
        /// </summary>
        public void PushArmedFailures(ArmedFailureData[] data)
        {
            lock(newArmedFailuresQueue)
                newArmedFailuresQueue.Enqueue(data);
            workLock.Set();
        }

        /// <summary>
        /// Applied directly on the callback thread and not queued. It replaces the catalogue used
        /// to resolve ids.
        /// </summary>
        public void pushAllFailures(Failure[] failures)
        {
            foreach (var f in failures)
                f.host = this;
            this.failures = failures;
        }

        /// <summary>
        /// Arms failures on the host and returns the matching handle.
        /// </summary>
        internal ArmedFailure createArmedFailure(FailureCondition condition, Failure[] failures)
        {
            if (!isConnected)
                throw new NotConnectedException();

            // Sends relative seconds, so the host does not depend on the client's clock value.
            if(condition != null)
                condition.setSeconds();

            var id = host.createArmedFailure(failures.Select(f => f.id).ToArray(), condition);

            ArmedFailure newAF = null, result;

            lock (armedFailures)
            {
                // A push may already have added this id on the guard thread. In that case the
                // existing object is returned and onNew is not raised again.
                if (!armedFailures.ContainsKey(id))
                {
                    newAF = armedFailures[id] = new ArmedFailure(id, this, condition, false);
                    armedFailures[id].failures = failures;
                }
                result = armedFailures[id];
            }

            // onNew fires on the caller's thread, outside the lock.
            if(newAF != null)
                newAF.notify();
            
            return result;
        }

        /// <summary>
        /// Throws when disconnected, and otherwise forwards only the id.
        /// </summary>
        internal void resetArmedFailure(ArmedFailure armedFailure)
        {
            if (!isConnected)
                throw new NotConnectedException();

            host.resetArmedFailure(armedFailure.id);
        }

        /// <summary>
        /// The scenario methods check the connection and then pass through. Unlike the other calls,
        /// host exceptions reach the caller unwrapped.
        /// </summary>
        public bool createTCASConflict(int distance, int verticalSeparation, int bearing)
        {
            if (!isConnected)
                throw new NotConnectedException();

            return host.createTCASConflict(distance, verticalSeparation, bearing);
        }

        public bool createWindshear(bool earlyDetection, int passingAltitude)
        {
            if (!isConnected)
                throw new NotConnectedException();

            return host.createWindshear(earlyDetection, passingAltitude);
        }

        public bool windshearArmed()
        {
            if (!isConnected)
                throw new NotConnectedException();

            return host.windshearArmed();
        }

        public void clearWindshear()
        {
            if (!isConnected)
                throw new NotConnectedException();

            host.clearWindshear();
        }

        public bool setUnusualAttitude(float pitch, float roll)
        {
            if (!isConnected)
                throw new NotConnectedException();

            return host.setUnusualAttitude(pitch, roll);
        }
        #endregion sync methods
    }
}
