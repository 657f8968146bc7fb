' Splits received text into SMTP command lines and raises CommandReceived once per line, without
' its terminator. Line feeds are dropped, so a carriage return alone ends a command, and partial
' lines wait in the buffer for later Receive calls.
Imports System.Text

Public Class SmtpProtocol
	Implements IProtocol
#Region "Private Data Members"
	Private m_commandBuffer As StringBuilder = New StringBuilder(4096)
#End Region

#Region "Constructors and Destructors"
#End Region

#Region "Private Methods"
#End Region

#Region "Public Methods"
	Public Sub Receive(ByVal data As String) Implements IProtocol.Receive
		m_commandBuffer.Append(data.Replace(ControlChars.Lf, ""))
		Me.ExtractCommand()

	End Sub


#End Region

#Region "IProtocol Interface"
       Public Event CommandReceived As CommandReceivedEventHandler Implements IProtocol.CommandReceived

	Private Sub ExtractCommand()
			Dim c As String = m_commandBuffer.ToString
			Dim pos As Integer = c.IndexOf(ControlChars.Cr, 0)
			
			Try
				Do While pos >= 0
				' We found the command terminator (carriage return).  
				' Extract the command from the line and raise our command received event
				Dim command As String = c.Substring(0, pos)
				OnCommandReceived(New CommandReceivedEventArgs(command))
				' Removes the command and its CR; the buffer "HELO a" CR "MAIL" raises "HELO a"
				' and keeps "MAIL" until a later CR arrives.
				m_commandBuffer.Remove(0, pos+1)
				c = m_commandBuffer.ToString
				pos = c.IndexOf(ControlChars.Cr, 0)
			Loop
			Finally
				' This runs even if a handler throws, and it discards a buffer over 32768
				' characters, for example an unterminated line, leaving a fresh one.
				If m_commandBuffer.Length > 32768 Then
					m_commandBuffer = New StringBuilder(4096)
				End If
			End Try
	End Sub

       Protected Sub OnCommandReceived(ByVal e As CommandReceivedEventArgs)
           RaiseEvent CommandReceived(Me, e)
       End Sub
#End Region

#Region "Public Properties"

	Public Function GetOnConnectResponse() As String Implements IProtocol.GetOnConnectResponse
		Return "220 " + System.Environment.MachineName + " Simple Mail Transfer Test Service Ready" + ControlChars.CrLf
	End Function
#End Region

End Class
