''' <summary>
''' An application exception whose message can carry an Integer under the Data key "CANError" and
''' also a UInteger under "SDOError", so handlers can read those codes from Data.
''' </summary>
Public Class CANException : Inherits System.ApplicationException
	Public Sub New(ByVal messageValue As String)
		MyBase.New(messageValue)
	End Sub

	Public Sub New(ByVal messageValue As String, ByVal CANErr As Integer)
		MyBase.New(messageValue)
		Me.Data.Add("CANError", CANErr)
	End Sub

	Public Sub New(ByVal messageValue As String, ByVal CANErr As Integer, ByVal SDOErr As UInteger)
		MyBase.New(messageValue)
		Me.Data.Add("CANError", CANErr)
		Me.Data.Add("SDOError", SDOErr)
	End Sub

End Class
