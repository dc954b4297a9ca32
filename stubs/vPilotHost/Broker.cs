// Stand-in for the pilot client's broker: each request prints its name and arguments and is kept
// in Calls; Raise turns a typed line into the event that the line names (forms in the README).
using System;
using System.Collections.Generic;
using System.Linq;
using Metacraft.Vatsim.Vpilot.Plugins;
using Metacraft.Vatsim.Vpilot.Plugins.Events;

namespace vPilotHost
{
    public class Broker : IBroker
    {
        public readonly List<string> Calls = new List<string>();

        public event EventHandler<AtisReceivedEventArgs> AtisReceived;
        public event EventHandler<BroadcastMessageReceivedEventArgs> BroadcastMessageReceived;
        public event EventHandler<MetarReceivedEventArgs> MetarReceived;
        public event EventHandler<NetworkConnectedEventArgs> NetworkConnected;
        public event EventHandler NetworkDisconnected;
        public event EventHandler<PrivateMessageReceivedEventArgs> PrivateMessageReceived;
        public event EventHandler<RadioMessageReceivedEventArgs> RadioMessageReceived;
        public event EventHandler<FlightPlanReceivedEventArgs> FlightPlanReceived;
        public event EventHandler NoFlightPlanError;
        public event EventHandler<ControllerAddedEventArgs> ControllerAdded;
        public event EventHandler<ControllerDeletedEventArgs> ControllerDeleted;
        public event EventHandler<ControllerFrequencyChangedEventArgs> ControllerFrequencyChanged;
        public event EventHandler<ControllerLocationChangedEventArgs> ControllerLocationChanged;
        public event EventHandler<SelcalAlertReceivedEventArgs> SelcalAlertReceived;
        public event EventHandler SessionEnded;

        /// <summary>
        /// Requests are only recorded and printed here; nothing is sent and no event follows. The
        /// pilot client passes them to the network and, for a METAR request, later raises
        /// MetarReceived with the reply.
        /// </summary>
        void Record(string name, params object[] args)
        {
            var line = name + " " + string.Join(" ", args);
            lock (Calls)
                Calls.Add(line);
            Console.WriteLine(line);
        }

        public void PostDebugMessage(string message) { Record("debug:", message); }
        public void RequestMetar(string station) { Record("RequestMetar", station); }
        public void RequestAtis(string callsign) { Record("RequestAtis", callsign); }
        public void FileFlightPlan(params object[] fields) { Record("FileFlightPlan", fields); }
        public void RequestFlightPlan() { Record("RequestFlightPlan"); }
        public void SendRadioMessage(string message) { Record("SendRadioMessage", message); }
        public void SendPrivateMessage(string to, string message) { Record("SendPrivateMessage", to, message); }
        public void RequestConnect(string callsign, string typeCode, string selcalCode) { Record("RequestConnect", callsign, typeCode, selcalCode); }
        public void RequestDisconnect() { Record("RequestDisconnect"); }
        public void SetModeC(bool on) { Record("SetModeC", on); }
        public void SquawkIdent() { Record("SquawkIdent"); }

        static int[] Numbers(string list) { return list.Split(',').Select(int.Parse).ToArray(); }

        public void Raise(string line)
        {
            var f = line.Split('|');
            switch (f[0])
            {
                case "atis": AtisReceived?.Invoke(this, new AtisReceivedEventArgs { From = f[1], Lines = f.Skip(2).ToList() }); break;
                case "broadcast": BroadcastMessageReceived?.Invoke(this, new BroadcastMessageReceivedEventArgs { From = f[1], Message = f[2] }); break;
                case "metar": MetarReceived?.Invoke(this, new MetarReceivedEventArgs { Metar = f[1] }); break;
                case "connected": NetworkConnected?.Invoke(this, new NetworkConnectedEventArgs { Callsign = f[1], TypeCode = f[2], SelcalCode = f[3], ObserverMode = f[4] == "1" }); break;
                case "disconnected": NetworkDisconnected?.Invoke(this, EventArgs.Empty); break;
                case "privatemsg": PrivateMessageReceived?.Invoke(this, new PrivateMessageReceivedEventArgs { From = f[1], Message = f[2] }); break;
                case "radiomsg": RadioMessageReceived?.Invoke(this, new RadioMessageReceivedEventArgs { Frequencies = Numbers(f[1]), From = f[2], Message = f[3] }); break;
                case "fpl":
                    FlightPlanReceived?.Invoke(this, new FlightPlanReceivedEventArgs
                    {
                        Callsign = f[1], DepartureAirport = f[2], DestinationAirport = f[3], CruiseAltitude = int.Parse(f[4]), CruiseSpeed = int.Parse(f[5]),
                        Route = f[6], Remarks = f[7], Equipment = f[8], DepartureTime = f[9], EnrouteHours = int.Parse(f[10]), EnrouteMinutes = int.Parse(f[11]),
                        FuelHours = int.Parse(f[12]), FuelMinutes = int.Parse(f[13]), IsVfr = f[14] == "1"
                    });
                    break;
                case "noflightplan": NoFlightPlanError?.Invoke(this, EventArgs.Empty); break;
                case "ctrladded": ControllerAdded?.Invoke(this, new ControllerAddedEventArgs { Callsign = f[1], Frequency = int.Parse(f[2]), Latitude = double.Parse(f[3]), Longitude = double.Parse(f[4]) }); break;
                case "ctrldeleted": ControllerDeleted?.Invoke(this, new ControllerDeletedEventArgs { Callsign = f[1] }); break;
                case "ctrlfreq": ControllerFrequencyChanged?.Invoke(this, new ControllerFrequencyChangedEventArgs { Callsign = f[1], NewFrequency = int.Parse(f[2]) }); break;
                case "ctrlpos": ControllerLocationChanged?.Invoke(this, new ControllerLocationChangedEventArgs { Callsign = f[1], NewLatitude = double.Parse(f[2]), NewLongitude = double.Parse(f[3]) }); break;
                case "selcal": SelcalAlertReceived?.Invoke(this, new SelcalAlertReceivedEventArgs { From = f[1], Frequencies = Numbers(f[2]) }); break;
                case "sessionend": SessionEnded?.Invoke(this, EventArgs.Empty); break;
                default: Console.WriteLine("unknown event: " + f[0]); break;
            }
        }
    }
}
