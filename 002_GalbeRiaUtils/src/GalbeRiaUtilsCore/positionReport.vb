' Holds latitude and longitude as Double, and altitude and speed as Integer.
Namespace GalbeRiaUtilsCore
Public Structure positionReport

  Public Latitude As Double
  Public Longitude As Double
  Public Altitude As Integer
  Public Speed As Integer

End Structure
End Namespace
