' Pairs a message string with an ATISResult code: OK, STATION_NOT_FOUND or ERROR.
Namespace GalbeRiaUtilsCore
Public Structure DATIS
  Public message As String
  Public result As ATISResult

  Public Enum ATISResult
    OK
    STATION_NOT_FOUND
    [ERROR]
  End Enum

End Structure

End Namespace
