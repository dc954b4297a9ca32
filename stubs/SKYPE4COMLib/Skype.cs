// Stand-in for SKYPE4COMLib, the COM library of the Skype program, which cannot run here.
// It holds the members clsSATCOM uses; Skype.Simulate plays the Skype program's part.
using System.Collections.Generic;

namespace SKYPE4COMLib
{
    public enum TCallStatus { clsRouting, clsRinging, clsInProgress, clsFinished, clsFailed, clsRefused, clsCancelled }

    public enum TCallType { cltIncomingP2P, cltOutgoingP2P }

    public delegate void CallStatusHandler(Call pCall, TCallStatus Status);

    public class Client
    {
        public bool IsRunning { get; private set; }
        public void Start() { IsRunning = true; }
        public void Minimize() { }
    }

    public class Call
    {
        internal Skype skype;
        public int Id { get; internal set; }
        public TCallType Type { get; internal set; }
        public TCallStatus Status { get; internal set; }
        public string PartnerHandle { get; internal set; }
        public string PartnerDisplayName => PartnerHandle;
        public void Answer() { skype.Move(this, TCallStatus.clsInProgress); }
        public void Finish() { skype.Move(this, TCallStatus.clsFinished); }
    }

    public class Skype
    {
        static Skype last;
        readonly Dictionary<int, Call> calls = new Dictionary<int, Call>();

        public Skype() { last = this; }

        public Client Client { get; } = new Client();
        public string ApiWrapperVersion => "stand-in";
        public int Protocol => 1;
        public void Attach(int protocol, bool wait) { }
        public Call this[int id] => calls[id];
        public event CallStatusHandler CallStatus;

        /// <summary>
        /// On the last Skype object made: rings a call in, or moves an outgoing call, to the status
        /// given, as the Skype program would.
        /// </summary>
        public static Call Simulate(int id, TCallType type, TCallStatus status, string partnerHandle)
        {
            Call call;
            if (!last.calls.TryGetValue(id, out call))
                last.calls[id] = call = new Call { skype = last, Id = id, Type = type, PartnerHandle = partnerHandle };
            last.Move(call, status);
            return call;
        }

        internal void Move(Call call, TCallStatus status)
        {
            call.Status = status;
            CallStatus?.Invoke(call, status);
        }
    }
}
