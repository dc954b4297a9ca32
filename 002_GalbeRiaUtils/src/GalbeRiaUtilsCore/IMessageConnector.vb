' Contract of two subs, each taking a message type and a message string.
Namespace GalbeRiaUtilsCore
Public Interface IMessageConnector

  Sub sendMessage(messageType As String, message As String)
  Sub getMessage(messageType As String, message As String)

End Interface
End Namespace
