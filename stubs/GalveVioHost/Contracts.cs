// The SDK service's side of the contracts in GalveVio.cs, with what a Mono server needs: the
// UpdateDataRefValue callback is one-way, and Unmatched drops the client's reply to it.
using System.Collections.Generic;
using System.ServiceModel;
using System.ServiceModel.Channels;
using GalveVio;

namespace GalveVioHost
{
    [ServiceContract(SessionMode = SessionMode.Required, CallbackContract = typeof(ISDKCallback))]
    public interface ISDK
    {
        [OperationContract] void Subscribe();
        [OperationContract] object ReadDataRef(string name);
        [OperationContract] bool RegisterDataRef(string name, int channel, int interval);
        [OperationContract] bool WriteDataRef(int channel, object value);
        [OperationContract] DataRefDescription[] getAllDescriptions();
        [OperationContract] int createArmedFailure(string[] failure, FailureCondition failureCondition);
        [OperationContract(IsOneWay = true)] void resetArmedFailure(int p);
        [OperationContract] bool createTCASConflict(int distance, int verticalSeparation, int bearing);
        [OperationContract] bool createWindshear(bool earlyDetection, int passingAltitude);
        [OperationContract] bool setUnusualAttitude(float pitch, float roll);
        [OperationContract] void clearWindshear();
        [OperationContract] bool windshearArmed();
        [OperationContract] void setSDKPriorityMode(bool priority);
        [OperationContract(IsOneWay = true, Action = "*")] void Unmatched(Message m);
    }

    public interface ISDKCallback
    {
        [OperationContract(IsOneWay = true)] void UpdateDataRefValue(Dictionary<int, object> updates);
        [OperationContract(IsOneWay = true)] void PushArmedFailures(ArmedFailureData[] failure);
        [OperationContract(IsOneWay = true)] void pushAllFailures(Failure[] failures);
    }
}
