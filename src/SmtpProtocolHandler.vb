''' <summary>
''' Answers SMTP commands with fixed replies through a two-state machine. While waiting for a
''' client, the first four characters, upper-cased, pick the reply, so "helo x" matches HELO and
''' anything shorter than four characters gets the 500 error. HELO, MAIL, RCPT, NOOP and RSET get
''' 250 replies, and none of them stores anything. QUIT's result is built with a second argument of
''' True. DATA switches to receiving the body: every line gets an empty reply until one that is just
''' a period, which returns to waiting with 250 OK.
''' </summary>
Public Class SmtpProtocolHandler
	Implements IProtocolHandler

#Region "Private Data Members"
	Private Enum SMTP_STATE
		WaitingForClient = 0
		ReceivingDataBlock = 1
	End Enum
	Private m_state As SMTP_STATE = SMTP_STATE.WaitingForClient
#End Region

#Region "Constructors and Destructors"
#End Region

#Region "Private Methods"
#End Region

#Region "Public Methods"
#End Region

#Region "IProtocolHandler Interface"
		Public Function ExecuteCommand(ByVal command As String) As ExecuteCommandResult Implements IProtocolHandler.ExecuteCommand
			Dim c4 As String = ""

			If m_state = SMTP_STATE.WaitingForClient Then
					If (command.Length >= 4) Then
						c4 = command.Substring(0, 4).ToUpper()
					End If

					Select Case c4
						Case "HELO"
							Return New ExecuteCommandResult("250 " + System.Environment.MachineName + ControlChars.CrLf)
						Case "DATA"
						m_state = SMTP_STATE.ReceivingDataBlock
						Return New ExecuteCommandResult("354 Start mail input; end with <CRLF>.<CRLF>" + ControlChars.CrLf)
						Case "MAIL"
							Return New ExecuteCommandResult("250 OK" + ControlChars.CrLf)
						Case "RCPT"
						Return New ExecuteCommandResult("250 OK" + ControlChars.CrLf)
						Case "NOOP"
						Return New ExecuteCommandResult("250 OK" + ControlChars.CrLf)
						Case "QUIT"
						Return New ExecuteCommandResult("221 " + System.Environment.MachineName + " Service closing transmission channel" + ControlChars.CrLf, True)
						Case "RSET"
						Return New ExecuteCommandResult("250 OK" + ControlChars.CrLf)
						Case Else
						Return New ExecuteCommandResult("500 Syntax error, command unrecognized" + ControlChars.CrLf)
				End Select
		ElseIf m_state = SMTP_STATE.ReceivingDataBlock Then
			If command.IndexOf("."c) = 0 AndAlso command.Length = 1 Then
				m_state = SMTP_STATE.WaitingForClient
				Return New ExecuteCommandResult("250 OK" + ControlChars.CrLf)
			Else
					Return New ExecuteCommandResult("")
			End If
		Else
				Return New ExecuteCommandResult("500 Syntax error, command unrecognized" + ControlChars.CrLf)

			End If

		End Function
#End Region

#Region "Public Properties"
#End Region

End Class
