Imports System.Net.Sockets

''' <summary>
''' Plain holder for one mail: an ID, a size, a retrieved flag and the text, with ToString returning
''' the text. Pop3Mail does not use this class, because inside Pop3Mail the name Pop3Message
''' resolves to its own nested class.
''' </summary>
Public Class POP3Message
    Public MailID As Integer = 0
    Public ByteCount As Integer = 0
    Public Retrieved As Boolean = false
    Public Message As String = Nothing
    Public Overrides Function ToString() As String
        Return Message
    End Function
End Class

Public Class POP3Exception 
    Inherits ApplicationException
    Sub New( ByVal str as String) 
        MyBase.New(str) 
    End Sub 
End Class

''' <summary>
''' Extends TcpClient and reuses its socket through GetStream. Each command writes one
''' CRLF-terminated line and then reads one status line with Response, which must begin with "+OK".
''' Callers run Connect first, then List, Retrieve or Delete, and Disconnect last.
''' </summary>
Public Class Pop3Mail
    Inherits TcpClient
    ''' <summary>
    ''' Opens the socket, reads the server greeting, then sends USER and PASS in turn, and each must
    ''' get "+OK". The port defaults to 110.
    ''' </summary>
    Public Sub Connect( ByVal sServer as String, ByVal sUsername as String, ByVal sPassword as String,  Optional ByVal iPortNo As Integer=110)
        Try
            Dim sResponse As String
            Dim sRequest As String
            MyBase.Connect(sServer, iPortNo)

            'Client receives + OK
            sResponse = Response()
            ' A reply shorter than three characters, such as the empty string Response returns
            ' when the stream closes, makes Substring throw ArgumentOutOfRangeException instead of
            ' Pop3Exception.
            If sResponse.Substring(0, 3) <> "+OK" Then
                Throw New Pop3Exception(sResponse)
            End If

            'Clients sends Username
            sRequest = "USER " & sUsername & vbCrLf
            ' PASS is sent only after the server has accepted USER.
            Write(sRequest)

            'Client received + OK
            sResponse = Response()
            If sResponse.Substring(0, 3) <> "+OK" Then
                Throw New Pop3Exception(sResponse)
            End If

            'Client sends Password
            sRequest = "PASS " & sPassword & vbCrLf
            Write(sRequest)

            'Client receives + OK
            sResponse = Response()
            If sResponse.Substring(0, 3) <> "+OK" Then
                Throw New Pop3Exception(sResponse)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Sends QUIT, closes the connection and requires "+OK".
    ''' </summary>
    Public Sub Disconnect()
        Try
            Dim sResponse As String
            Dim sRequest As String

            'Send Header
            sRequest = "QUIT" & vbCrLf
            Write( sRequest)
            'Receive
            sResponse = Response()
            Close()
            If sResponse.Substring(0, 3) <> "+OK" Then
                Throw New Pop3Exception(sResponse)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' After LIST returns "+OK", each following line holds a message number and a size, and reading
    ''' stops at the line ".".
    ''' </summary>
    Public Function List() as ArrayList
        Dim lstMessages As New ArrayList
        Try
            Dim sResponse As String
            Dim sRequest As String

            'Send Header
            sRequest = "LIST" & vbCrLf
            Write( sRequest)
            'Receive
            sResponse = Response()
            If sResponse.Substring(0,3)  <> "+OK" Then Throw New Pop3Exception(sResponse)
            While true
                sResponse = Response()
                ' The comparison includes CRLF, because Response keeps the line ending.
                If sResponse = "." & vbCrLf  Then Exit While
                Dim m As New Pop3Message
                Dim sParts() As String
                Dim cSeps() As Char = " ".ToCharArray()

                ' For "1 1200" plus CRLF, the parts are "1" and "1200" plus CRLF. Integer.Parse
                ' accepts trailing CR and LF as white space, so bytes becomes 1200.
                sParts = sResponse.Split(cSeps)
                m.number = Integer.Parse(sParts(0))
                m.bytes = Integer.Parse(sParts(1))
                m.retrieved = false
                lstMessages.Add( m)
            End While
        Catch ex As Exception
            Throw ex
        End Try
        Return lstMessages
    End Function

    ''' <summary>
    ''' Returns a new object with the number and size copied from rhs, and leaves rhs unchanged. It
    ''' sends RETR with that number and appends every line up to ".", less the dot that the server
    ''' puts before a line that starts with one. A connection that closes before "." raises
    ''' Pop3Exception.
    ''' </summary>
    public Function Retrieve( ByVal rhs As Pop3Message) As Pop3Message
       try
            Dim sResponse As String
            Dim sRequest As String
            Dim reply As New Pop3Message
            reply.bytes =  rhs.bytes
            reply.number =  rhs.number
            'Send Header
            sRequest = "RETR " & rhs.number & vbCrLf
            Write( sRequest)
            'Receive
            sResponse = Response()
            If sResponse.Substring(0,3)  <> "+OK" Then Throw New Pop3Exception(sResponse)
            
            reply.retrieved = True

            While true
                sResponse = Response()
                If sResponse = "." & vbCrLf  Then Exit While
                If sResponse = "" Then Throw New Pop3Exception("Connection closed before the end of the message")
                If sResponse.StartsWith(".") Then sResponse = sResponse.Substring(1)
                ' Lines are appended with their CRLF, so message keeps the line breaks of the
                ' mail.
                reply.message &=  sResponse
            End While
            Return reply
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Encodes the text as ASCII, so non-ASCII characters become "?".
    ''' </summary>
    Private Sub Write( ByVal message As String)
        Try
            Dim aEncoding As New System.Text.ASCIIEncoding
            Dim byteBuffer As Byte() = aEncoding.GetBytes( message)
            Dim netStream As NetworkStream = GetStream()
            netStream.Write( byteBuffer, 0, byteBuffer.Length)
            ' The debug trace hides the password.
            Debug.WriteLine( "WRITE:" & If(message.StartsWith("PASS ", StringComparison.Ordinal), "PASS ****", message))
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Sends DELE with the message number and requires "+OK".
    ''' </summary>
    public Sub [Delete]( byVal rhs As Pop3Message)
        try
            Dim sResponse As String
            Dim sRequest As String
            'Send Header
            sRequest = "DELE "& rhs.number & vbCrLf
            Write( sRequest)
            'Receive
            sResponse = Response()
            If sResponse.Substring(0, 3) <> "+OK" Then
                Throw New Pop3Exception(sResponse)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Reads one byte at a time until a LF byte (10) or until Read returns 0. It returns the line
    ''' with its CR and LF, or an empty string if the stream ends at once.
    ''' </summary>
    Private Function Response() As String
        Dim sResponse As String = ""
        Try
            Dim aEncoding As New System.Text.ASCIIEncoding
            Dim byteBuffer(1023) As Byte
            Dim netStream As NetworkStream = GetStream()
            Dim iLength As Integer = 0
            While true
                Dim byteRead(0) As Byte
                If netStream.Read( byteRead, 0, 1) = 1 Then
                    ' A line longer than the buffer doubles it.
                    If iLength > UBound(byteBuffer) Then ReDim Preserve byteBuffer(2 * iLength - 1)
                    byteBuffer( iLength) = byteRead(0)
                    iLength +=1
                    ' The LF is stored before the loop exits, so callers can compare against "." &
                    ' vbCrLf.
                    If byteRead(0) = 10 Then Exit While
                Else
                    Exit While
                End If
            End While
            sResponse = aEncoding.GetString( byteBuffer, 0, iLength)
            Debug.WriteLine( "READ:" & sResponse)
        Catch ex As Exception
            Throw ex
        End Try
        Return sResponse
    End Function

    ''' <summary>
    ''' Inside Pop3Mail, Pop3Exception refers to this nested class and not to the namespace-level
    ''' one.
    ''' </summary>
    Public Class Pop3Exception 
        Inherits ApplicationException
        Sub New( ByVal str as String) 
            MyBase.New(str)
        End Sub 
    End Class

    ''' <summary>
    ''' Used by List, Retrieve and Delete. Its fields are Long, while the outer class uses Integer.
    ''' </summary>
    Public Class Pop3Message
        Public number As Long
        Public bytes As Long
        Public retrieved As Boolean
        Public message As String
    End Class

End Class
