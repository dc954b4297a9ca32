// Stand-in for the pilot client's plug-in SDK: the interfaces and event data that plugin.vb uses.
// The pilot client itself is not rebuilt; Broker.cs answers its part.
using System;
using System.Collections.Generic;
using Metacraft.Vatsim.Vpilot.Plugins.Events;

namespace Metacraft.Vatsim.Vpilot.Plugins
{
    public interface IPlugin
    {
        string Name { get; }
        void Initialize(IBroker broker);
    }

    public interface IBroker
    {
        event EventHandler<AtisReceivedEventArgs> AtisReceived;
        event EventHandler<BroadcastMessageReceivedEventArgs> BroadcastMessageReceived;
        event EventHandler<MetarReceivedEventArgs> MetarReceived;
        event EventHandler<NetworkConnectedEventArgs> NetworkConnected;
        event EventHandler NetworkDisconnected;
        event EventHandler<PrivateMessageReceivedEventArgs> PrivateMessageReceived;
        event EventHandler<RadioMessageReceivedEventArgs> RadioMessageReceived;
        event EventHandler<FlightPlanReceivedEventArgs> FlightPlanReceived;
        event EventHandler NoFlightPlanError;
        event EventHandler<ControllerAddedEventArgs> ControllerAdded;
        event EventHandler<ControllerDeletedEventArgs> ControllerDeleted;
        event EventHandler<ControllerFrequencyChangedEventArgs> ControllerFrequencyChanged;
        event EventHandler<ControllerLocationChangedEventArgs> ControllerLocationChanged;
        event EventHandler<SelcalAlertReceivedEventArgs> SelcalAlertReceived;
        event EventHandler SessionEnded;

        void PostDebugMessage(string message);
        void RequestMetar(string station);
        void RequestAtis(string callsign);
        void FileFlightPlan(params object[] fields);
        void RequestFlightPlan();
        void SendRadioMessage(string message);
        void SendPrivateMessage(string to, string message);
        void RequestConnect(string callsign, string typeCode, string selcalCode);
        void RequestDisconnect();
        void SetModeC(bool on);
        void SquawkIdent();
    }
}

namespace Metacraft.Vatsim.Vpilot.Plugins.Events
{
    public class AtisReceivedEventArgs : EventArgs { public string From; public List<string> Lines; }
    public class BroadcastMessageReceivedEventArgs : EventArgs { public string From, Message; }
    public class MetarReceivedEventArgs : EventArgs { public string Metar; }
    public class NetworkConnectedEventArgs : EventArgs { public string Callsign, TypeCode, SelcalCode; public bool ObserverMode; }
    public class PrivateMessageReceivedEventArgs : EventArgs { public string From, Message; }
    public class RadioMessageReceivedEventArgs : EventArgs { public int[] Frequencies; public string From, Message; }
    public class ControllerAddedEventArgs : EventArgs { public string Callsign; public int Frequency; public double Latitude, Longitude; }
    public class ControllerDeletedEventArgs : EventArgs { public string Callsign; }
    public class ControllerFrequencyChangedEventArgs : EventArgs { public string Callsign; public int NewFrequency; }
    public class ControllerLocationChangedEventArgs : EventArgs { public string Callsign; public double NewLatitude, NewLongitude; }
    public class SelcalAlertReceivedEventArgs : EventArgs { public string From; public int[] Frequencies; }

    public class FlightPlanReceivedEventArgs : EventArgs
    {
        public string Callsign, DepartureAirport, DestinationAirport, Route, Remarks, Equipment, DepartureTime;
        public int CruiseAltitude, CruiseSpeed, EnrouteHours, EnrouteMinutes, FuelHours, FuelMinutes;
        public bool IsVfr;
    }
}
