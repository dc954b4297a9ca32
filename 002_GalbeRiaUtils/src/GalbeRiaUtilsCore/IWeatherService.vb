' Contract returning METAR and TAF strings for an ICAO code, plus a Register step.
Namespace GalbeRiaUtilsCore
Public Interface IWeatherService

  Function getMETAR(ICAO As String) As String
  Function getTAF(ICAO As String) As String
  Sub Register()

End Interface
End Namespace
