' Sends one email over SMTP per SendMail call, combining the call's arguments with instance
' settings for server, port, SSL, credentials, sender, reply-to and override receiver. SendMail
' does not throw: it returns False and stores the failure in ErrorException. When an override
' receiver is set, all recipients are replaced by it and the original addressing is put ahead of
' the body. A new SmtpClient and MailMessage are built and disposed on each call, so settings may
' change between sends.
Imports System.Net
Imports System.Net.Mail

''' <summary>
''' 	Class clsMail
''' </summary>
Public Class clsMail
  Implements IDisposable

  ''' <summary>
  ''' Holds the last SendMail failure; it is not reset when a later send succeeds.
  ''' </summary>
  Private _exErrorException As Exception
  Private _sSMTPServer As String = ""
  ''' <summary>
  ''' 25 is the standard SMTP port; with 25 or a non-positive value SendMail uses the SmtpClient
  ''' constructor that takes only a host.
  ''' </summary>
  Private _iPortNo As Integer = 25
  Private _bEnableSSL As Boolean = False
  Private _sOverrideReceiver As String
  Private _cCredentials As NetworkCredential
  Private _sFrom As String = "", _sReplyTo As String = ""

  Public ReadOnly Property ErrorException As Exception
    Get
      Return _exErrorException
    End Get
  End Property

#Region "Public Methods"

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(ByVal sSMTPServer As String)
    MyBase.New()
    _sSMTPServer = sSMTPServer
  End Sub

  Public Sub New(ByVal sSMTPServer As String, ByVal iPortNo As Integer)
    MyBase.New()
    _sSMTPServer = sSMTPServer
    ' A zero or negative port keeps the default of 25.
    If iPortNo > 0 Then _iPortNo = iPortNo
  End Sub

  Public Sub New(ByVal sSMTPServer As String, ByVal iPortNo As Integer, ByVal bEnableSSLEncryption As Boolean)
    MyBase.New()
    _sSMTPServer = sSMTPServer
    If iPortNo > 0 Then _iPortNo = iPortNo
    If bEnableSSLEncryption = True Then _bEnableSSL = bEnableSSLEncryption
  End Sub

  Public Property OverrideReceiver As String
    Get
      Return _sOverrideReceiver
    End Get
    Set(ByVal value As String)
      _sOverrideReceiver = value
    End Set
  End Property

  Public Property SMTPServer As String
    Get
      Return _sSMTPServer
    End Get
    Set(ByVal value As String)
      _sSMTPServer = value
    End Set
  End Property

  Public Property Port As Integer
    Get
      Return _iPortNo
    End Get
    Set(ByVal value As Integer)
      _iPortNo = value
    End Set
  End Property

  Public Property Credentials As NetworkCredential
    Get
      Return _cCredentials
    End Get
    Set(ByVal value As NetworkCredential)
      _cCredentials = value
    End Set
  End Property

	Public Property [From] As String
		Get
			Return _sFrom
		End Get
		Set(ByVal value As String)
			_sFrom = value
		End Set
	End Property

	Public Property EnableSSL As Boolean
		Get
			Return _bEnableSSL
		End Get
		Set(ByVal value As Boolean)
			_bEnableSSL = value
		End Set
	End Property

	Public Property ReplyTo As String
		Get
			Return _sReplyTo
		End Get
		Set(ByVal value As String)
			_sReplyTo = value
		End Set
	End Property

	''' <summary>
	''' Returns True only after Send completes. Missing sender, missing receiver or a Nothing server
	''' returns False with a message in ErrorException, and any exception is caught the same way.
	''' </summary>
	Public Function SendMail(ByVal sSubject As String, ByVal sBody As String, ByVal sFrom As String, ByVal sTo As String, Optional ByVal sCCTo As String = "", _
													Optional ByVal sBCCTo As String = "", Optional ByVal bIsHTMLMail As Boolean = True, Optional ByVal objMailAttachment As List(Of Attachment) = Nothing) As Boolean
		Dim bResult As Boolean = False, mMessage As MailMessage = Nothing, oMailClient As System.Net.Mail.SmtpClient = Nothing

		Try

			Dim sOverrideMessage As String = ""

			' The instance-level From takes precedence over the sFrom argument whenever it is set.
			If _sFrom <> "" Then sFrom = _sFrom

			If IsNothing(sFrom) OrElse sFrom.Trim = "" Then
				_exErrorException = New Exception("From email cannot be empty.")
				Exit Function
			End If

			' Example: sTo "a@x;b@x", sCCTo "c@x" and override "t@x" give a body that starts with
			' a header listing Receiver [a@x;b@x] and CC [c@x]. The message then goes only to t@x,
			' with CC and BCC cleared.
			If _sOverrideReceiver <> "" Then
				Dim sLineBreak As String = ""
				' The header's line breaks follow the body format, so it reads correctly in both
				' HTML and plain-text mail.
				If bIsHTMLMail Then
					sLineBreak = "<BR>"
				Else
					sLineBreak = vbNewLine
				End If

				sOverrideMessage &= "----------------------------------" & sLineBreak
				sOverrideMessage &= "  Original Email Sender/Receiver  " & sLineBreak
				sOverrideMessage &= "----------------------------------" & sLineBreak

				sOverrideMessage &= "Receiver: [" & sTo & "]" & sLineBreak
				sOverrideMessage &= "CC: [" & sCCTo & "]" & sLineBreak
				sOverrideMessage &= "BCC: [" & sBCCTo & "]" & sLineBreak

				If _sReplyTo.Trim <> "" Then
					sOverrideMessage &= "Reply-To: [" & _sReplyTo & "]" & sLineBreak
				End If

				sOverrideMessage &= sLineBreak

				sOverrideMessage &= "----------------------------------------------------------------------------------------------------"
				sOverrideMessage &= sLineBreak & "Original Email Body" & sLineBreak
				sOverrideMessage &= "----------------------------------------------------------------------------------------------------"
				sOverrideMessage &= sLineBreak

				sBody = sOverrideMessage & sBody

				sTo = _sOverrideReceiver

				sBCCTo = ""
				sCCTo = ""
			End If

			' Checked after the override so that an override receiver can stand in for an empty
			' sTo.
			If IsNothing(sTo) OrElse sTo.Trim = "" Then
				_exErrorException = New Exception("Receiver email cannot be empty.")
				Exit Function
			End If

			' Only Nothing is rejected here; an empty string passes this check.
			If IsNothing(_sSMTPServer) Then
				_exErrorException = New Exception("SMTP Server cannot be empty.")
				Exit Function
			End If

			' Semicolons become commas, the separator MailMessage and MailAddressCollection.Add
			' accept for several addresses.
			sFrom = sFrom.Replace(";", ",")
			sTo = sTo.Replace(";", ",")
			If Not IsNothing(sCCTo) Then sCCTo = sCCTo.Replace(";", ",")
			If Not IsNothing(sBCCTo) Then sBCCTo = sBCCTo.Replace(";", ",")
			' The field itself is rewritten, so ReplyTo returns the comma form after a send.
			_sReplyTo = _sReplyTo.Replace(";", ",")

			If _iPortNo > 0 AndAlso _iPortNo <> 25 Then
				oMailClient = New System.Net.Mail.SmtpClient(_sSMTPServer, _iPortNo)
			Else
				oMailClient = New System.Net.Mail.SmtpClient(_sSMTPServer)
			End If

			If _bEnableSSL Then
				oMailClient.EnableSsl = True
			End If

			mMessage = New MailMessage(sFrom, sTo, sSubject.ToString, sBody.ToString)

			With mMessage
				If Not IsNothing(sCCTo) Then
					If sCCTo.Trim <> "" Then
						.CC.Add(sCCTo)
					End If
				End If

				If Not IsNothing(sBCCTo) Then
					If sBCCTo.Trim <> "" Then
						.Bcc.Add(sBCCTo)
					End If
				End If

				If Not IsNothing(_sReplyTo) Then
					If _sReplyTo.Trim <> "" Then
						.ReplyToList.Add(_sReplyTo)
					End If
				End If

				.Subject = sSubject.ToString
				.Body = sBody.ToString
				.IsBodyHtml = bIsHTMLMail

				If Not IsNothing(objMailAttachment) Then
					For Each objAttachment As Attachment In objMailAttachment
						.Attachments.Add(objAttachment)
					Next
				End If
			End With

			If Not _cCredentials Is Nothing Then oMailClient.Credentials = _cCredentials

			oMailClient.Send(mMessage)

			bResult = True

		Catch ex As Exception
			_exErrorException = ex
		Finally
			' Caller-supplied attachments are disposed even when the send fails, so they cannot be
			' reused in another call.
			If Not objMailAttachment Is Nothing Then
				For Each oAttach As Attachment In objMailAttachment
					oAttach.Dispose()
				Next
			End If

			If Not mMessage Is Nothing Then mMessage.Dispose()
			If Not oMailClient Is Nothing Then oMailClient.Dispose()

			System.GC.Collect()
			System.GC.Collect()
		End Try

		Return bResult

	End Function

#End Region

#Region " IDisposable Support "

  Private disposedValue As Boolean = False        ' To detect redundant calls

  ' IDisposable
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    ' Only the stored error is cleared, because SendMail already disposes its message and client
    ' after each send.
    If Not Me.disposedValue Then
      If disposing Then
        _exErrorException = Nothing
      End If
    End If
    Me.disposedValue = True
  End Sub

#End Region

#Region " IDisposable Support "
  ' This code added by Visual Basic to correctly implement the disposable pattern.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

End Class
