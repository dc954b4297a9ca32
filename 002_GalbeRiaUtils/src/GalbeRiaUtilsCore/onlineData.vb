' Plain record of six strings: callsign, origin, destination, route, rmk and ETA.
Namespace GalbeRiaUtilsCore
Public Structure onlineData
  Public callsign As String
  Public origin As String
  Public destination As String
  Public route As String
  Public rmk As String
  Public ETA As String
End Structure
End Namespace
