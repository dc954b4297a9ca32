Public Class printer
	Private Shared m_strclassname As Object = "PRINTER"
	''' <summary>
	''' Use lpr to send a file to a network printer
	''' </summary>
	''' <param name="fileName">Path of the file to send</param>
	''' <param name="ip">IP address of the printer</param>
	''' <param name="queue">Printing queue on the printer</param>
	Public Shared Function SendToPrinter(ByVal fileName As String, ByVal ip As String, ByVal queue As String) As Boolean
		Dim p As Diagnostics.Process = Nothing
		mySYS.log.addlog(String.Format("sending <{0}> to printer...", fileName), clsLog.Level.INFO, m_strclassname)
		Try
			p = New Diagnostics.Process
			p.StartInfo.FileName = "lpr"
			p.StartInfo.WindowStyle = Diagnostics.ProcessWindowStyle.Hidden
			' Quotes are stripped so no value can end its quoted argument early.
			p.StartInfo.Arguments = String.Format("-S ""{0}"" -P ""{1}"" ""{2}""", Replace(ip, """", ""), Replace(queue, """", ""), Replace(fileName, """", ""))
			p.Start()
			mySYS.log.addlog("Document sent to printer.", clsLog.Level.DEBUG, m_strclassname)
			' True only means lpr was started. Its exit code is never checked.
			Return True
		Catch ex As Exception
			mySYS.log.addlog(ex.ToString, clsLog.Level.FATAL, m_strclassname)
			Return False
		Finally
			If Not IsNothing(p) Then p.Dispose()
		End Try
	End Function
End Class
