' Defines a POP3 message record whose text is what ToString returns, and an exception type that
' carries only a message string.
Imports System.Net.Sockets

Public Class POP3Message
	Public MailID As Integer = 0
	Public ByteCount As Integer = 0
	Public Retrieved As Boolean = False
	Public Message As String = Nothing
	Public Overrides Function ToString() As String
		Return Message
	End Function
End Class
Public Class POP3Exception
	Inherits ApplicationException
       Public Sub New(ByVal str As String)
           MyBase.New(str)
       End Sub
   End Class
