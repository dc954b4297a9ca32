' Plain record of position, frequency and text strings, with no behavior.
Namespace GalbeRiaUtilsCore
Public Structure onlineATIS
  Public position As String
  Public frequency As String
  Public text As String
End Structure
End Namespace
