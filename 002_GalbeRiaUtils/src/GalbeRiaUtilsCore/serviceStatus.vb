' Four status values; Error is bracketed because it is a Visual Basic keyword.
Namespace GalbeRiaUtilsCore
Public Enum serviceStatus
  Running
  Idle
  Warning
  [Error]
End Enum
End Namespace
