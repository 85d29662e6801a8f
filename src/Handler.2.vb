Option Explicit On

Imports DBConnector
Imports Multilingual
Imports DevExpress.XtraBars
Imports System.Reflection
Imports System.Diagnostics
Imports System.Threading
Imports System.IO
Imports System.Data.OleDb
Imports LogSystem
Imports SystemPublicInterface

Public Class Handler
#Region "Class Variables"
    Private _AppTitle As String
    ''' <summary>
    ''' When True, messages shown to the user are prefixed with the source procedure name.
    ''' </summary>
    Private _DEBUGMODE As Boolean ' for development purposes

    Private iHistoryPos As Long = 1
    Private _MessageHistory(0 To 20) As String

    Private _MessageHolderDevExpress As BarStaticItem = Nothing

    Private WithEvents tmrCleaner As New System.Windows.Forms.Timer ' ticks on the UI thread
    Private _MsgHistoryHolder As TextBox = Nothing
    Private _MsgHistoryHolderDevExpress As ICS_DX_Controls.ICS_DX_Memobox = Nothing

    Private _db As iDatabaseInterface

    Private _Language As clsLanguage

    Private _UserID As Integer
    Private _UserName As String

    Private _SecurityObject As ISecurityInterface
    Private _ApplicationObject As iGetForm
    Private _MultiLingualObject As Multilingual.Processor

    Private _bSuppressMessages As Boolean
    Private _bTestingMode As Boolean
    Private _bStoreMessageInHistory As Boolean = False
    Private _sMessageHistory As String = ""
    Private _sSessionName As String = ""
    ''' <summary>
    ''' -1 means the Param flag has not been read yet. After the first read it holds Yes or No.
    ''' </summary>
    Private _iLanguageComboShown As YesNoType = -1 ' Tells you if user has more than one language

    Public Registry As clsRegistry

    Private _bWriteToLogFile As Boolean = False
    Private _sErrorLogFileName As String = ""

    Public _sApplicationVersion As String = ""

    Private _LogProcessor As LogSystem.Processor
    Public _ServerInterface As SystemLibraryInterface

#End Region

    Public Sub New(ByVal sApplicationTitle As String, _
                    ByVal DEBUGMODE As Boolean, _
                    Optional ByVal iCleanerInterval As Long = 15000, _
                    Optional ByVal bWriteToLogFile As Boolean = False, _
                    Optional ByVal sErrorLogFileName As String = "Log.dat", _
                    Optional ByVal sApplicationVersion As String = "")
        Try
            _AppTitle = sApplicationTitle
            _DEBUGMODE = DEBUGMODE

            Registry = New clsRegistry(Me)

            With tmrCleaner
                ' The interval is in milliseconds. The timer starts at once, so the first clearing
                ' can come before any message has been shown.
                .Interval = iCleanerInterval
                .Enabled = True
            End With

            If bWriteToLogFile Then
                ' The log processor exists only in file-logging mode. Every caller of
                ' WriteToErrorLogFile checks _bWriteToLogFile first.
                _LogProcessor = New LogSystem.Processor(sErrorLogFileName)
            End If
            ' Set after the processor exists, so a handler whose processor failed still shows
            ' its errors.
            _bWriteToLogFile = bWriteToLogFile

            _sApplicationVersion = sApplicationVersion

        Catch ex As Exception

        End Try
    End Sub

#Region "Properties"
    ''' <summary>
    ''' Array containing all messages shown to user
    ''' </summary>
    ''' <value>Message History Array</value>
    ''' <returns>MessageHistory()array</returns>
    ''' <remarks></remarks>
    Public Property MessageHistory() As String()
        Get
            MessageHistory = _MessageHistory
        End Get
        Set(ByVal Value As String())
            ' Wrapping uses UBound of whatever array is assigned here. iHistoryPos keeps its value
            ' when the array is replaced.
            _MessageHistory = Value
        End Set
    End Property

    Public Property MsgHistoryHolderDevExpress() As ICS_DX_Controls.ICS_DX_Memobox
        Get
            MsgHistoryHolderDevExpress = _MsgHistoryHolderDevExpress
        End Get
        Set(ByVal Value As ICS_DX_Controls.ICS_DX_Memobox)
            _MsgHistoryHolderDevExpress = Value
        End Set
    End Property
    ''' <summary>
    ''' Control for holding all messages in the history array
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MsgHistoryHolder() As TextBox
        Get
            MsgHistoryHolder = _MsgHistoryHolder
        End Get
        Set(ByVal Value As TextBox)
            _MsgHistoryHolder = Value
        End Set
    End Property
    ''' <summary>
    ''' Control for status bar messages
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MessageHolderDevExpress() As BarStaticItem
        Get
            MessageHolderDevExpress = _MessageHolderDevExpress
        End Get
        Set(ByVal Value As BarStaticItem)
            _MessageHolderDevExpress = Value
        End Set
    End Property
    ''' <summary>
    ''' Current Database interface
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DatabaseObject() As iDatabaseInterface
        Get
            DatabaseObject = _db
        End Get
        Set(ByVal Value As iDatabaseInterface)
            _db = Value
        End Set
    End Property
    ''' <summary>
    ''' Current Language Object
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Language() As clsLanguage
        Get
            Language = _Language
        End Get
        Set(ByVal Value As clsLanguage)
            _Language = Value
        End Set
    End Property
    ''' <summary>
    ''' ID of current user
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property UserID() As Integer
        Get
            UserID = _UserID
        End Get
        Set(ByVal Value As Integer)
            _UserID = Value
        End Set
    End Property
    ''' <summary>
    ''' Get/Set Current User Name
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property UserName() As String
        Get
            UserName = _UserName
        End Get
        Set(ByVal Value As String)
            _UserName = Value
        End Set
    End Property
    ''' <summary>
    ''' Application Object
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ApplicationObject() As iGetForm
        Get
            ApplicationObject = _ApplicationObject
        End Get
        Set(ByVal value As iGetForm)
            _ApplicationObject = value
        End Set
    End Property
    ''' <summary>
    ''' Security Object
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SecurityObject() As ISecurityInterface
        Get
            SecurityObject = _SecurityObject
        End Get
        Set(ByVal Value As ISecurityInterface)
            _SecurityObject = Value
        End Set
    End Property
    ''' <summary>
    ''' Multilingual Support Object
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MultiLingualObject() As Multilingual.Processor
        Get
            MultiLingualObject = _MultiLingualObject
        End Get
        Set(ByVal value As Multilingual.Processor)
            _MultiLingualObject = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Log Processor Object for writing to log files
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LogProcessor() As LogSystem.Processor
        Get
            LogProcessor = _LogProcessor
        End Get
    End Property

    ''' <summary>
    ''' Gets/Sets suppress messages option
    ''' True = do not show error messages
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SuppressMessages() As Boolean
        Get
            SuppressMessages = _bSuppressMessages
        End Get
        Set(ByVal value As Boolean)
            _bSuppressMessages = value
        End Set
    End Property
    ''' <summary>
    ''' Sets/Gets Testing Mode status
    ''' If TRUE errors are returned by throwing an exception
    ''' instead of calling the Err_Handler function
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property TestingMode() As Boolean
        Get
            TestingMode = _bTestingMode
        End Get
        Set(ByVal Value As Boolean)
            _bTestingMode = Value
        End Set
    End Property

    Public Property StoreMessageInHistory() As Boolean
        Get
            StoreMessageInHistory = _bStoreMessageInHistory
        End Get
        Set(ByVal Value As Boolean)
            _bStoreMessageInHistory = Value
        End Set
    End Property

    Public ReadOnly Property GetMessageHistory() As String
        Get
            ' Reading this property empties the buffer, so the same text is returned only once.
            ' Anything that reads it in passing, such as a debugger watch, loses the text.
            GetMessageHistory = _sMessageHistory
            _sMessageHistory = ""
        End Get
    End Property

    Public Property ServerInterface() As SystemPublicInterface.SystemLibraryInterface
        Get
            ServerInterface = _ServerInterface
        End Get
        Set(ByVal Value As SystemPublicInterface.SystemLibraryInterface)
            _ServerInterface = Value
        End Set
    End Property
    ''' <summary>
    ''' Sets and gets session name
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SessionName() As String
        Get
            SessionName = _sSessionName
        End Get
        Set(ByVal Value As String)
            _sSessionName = Value
        End Set
    End Property
#End Region

    Private Sub tmrCleaner_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrCleaner.Tick
        Try
            ' Clean the status bar after given time
            CleanStatusBar()
            ' One-shot: the timer stays off until the next status message turns it on again.
            tmrCleaner.Enabled = False
        Catch ex As Exception
            Err_Handler("tmrCleaner_Tick", ex)
        End Try
    End Sub

    ''' <summary>
    ''' This Procedure handles unknown errors
    ''' </summary>
    ''' <param name="sSource">Procedure where error occured</param>
    ''' <param name="excErr">Exception object holding error info</param>
    ''' <param name="mbStyle">Message box icon shown if debug is on</param>
    ''' <remarks></remarks>
    Public Sub Err_Handler( _
            ByVal sSource As String, _
            ByRef excErr As Exception, _
            Optional ByVal mbStyle As MsgBoxStyle = MsgBoxStyle.Critical)

        ' -- Generic Error Handler
        ' METHOD:   1. Perform any cleanup necessary following an error
        '           2. Determine if Debug.Mode = True
        '              to decide whether to show error message text
        '           3. Display error message for user

        ' INPUT:    sSource - location and name of procedure where Error occured

        ' CALLS:    none
        ' CREATED:  22 May 2002
        ' MODIFIED: 04 Dec 2004

        If TypeOf (excErr) Is OutOfMemoryException And Not _bSuppressMessages Then
            ' Out-of-memory goes back to the caller instead of being handled here, unless messages
            ' are suppressed.
            Throw excErr
        End If

        ' In testing mode the exception goes back to the caller before anything is logged or
        ' shown.
        If _bTestingMode Then Throw excErr

        Try

            ' Thread aborts are dropped without logging or showing anything.
            If TypeOf (excErr) Is ThreadAbortException Then Exit Sub

            ''''''''''''''''''''''''''''''''''''''''''''''
            ' 1. Cleanup following an error
            ' * Clean Status Bar

            CleanStatusBar()

            ''''''''''''''''''''''''''''''''''''''''''''''''''


            ''''''''''''''''''''''''''''''''''''''''''''''''''
            ' 2. Determine whether to show error messages and
            '    the level of info to show to the user
            ''''''''''''''''''''''''''''''''''''''''''''''''''

            Dim sMSG As String = String.Empty
            Dim sError As String = String.Empty
            ' Frame 1 of the current stack is the method that called Err_Handler. Its name is
            ' compared with sSource below.
            Dim mfSourceCalling As StackFrame = New StackFrame(1, False)

            Dim iLineNumber As Integer = -1

            ' Try to get source code line number where error occurred.
            If excErr IsNot Nothing Then
                Dim trError As StackTrace = New StackTrace(excErr, True)
                If trError.FrameCount > 0 Then
                    ' Frame 0 of the exception trace is where it was thrown. GetFileLineNumber gives 0
                    ' when no debug symbols are present, and iLineNumber stays -1 when there is no
                    ' exception or its trace has no frames.
                    Dim sfFrame As StackFrame = trError.GetFrame(0)
                    iLineNumber = sfFrame.GetFileLineNumber
                End If
            End If

            If excErr Is Nothing OrElse _
                String.IsNullOrEmpty(excErr.Message) Then
                ' excErr is ByRef, so the caller's variable now refers to this empty exception.
                ' The source text becomes the whole message shown to the user.
                excErr = New Exception("")
                sMSG = sSource
            Else
                If _DEBUGMODE Then sMSG &= sSource & ": "
                sMSG &= excErr.Message
            End If

            ' sError is the log text and holds the full exception dump. sMSG is the shorter text
            ' shown to the user.
            sError = excErr.ToString()
            If TypeOf (excErr) Is ReflectionTypeLoadException Then
                ' This catches any cases where a plug-in library may
                ' be missing important classes. This error trace will
                ' provide more detail into the cause of the missing objects.

                sError &= vbCrLf & vbCrLf & "Load Exceptions were:"

                ' Add all of the load exceptions...
                For Each Exc As Exception In CType(excErr, ReflectionTypeLoadException).LoaderExceptions
                    sError &= Exc.Message

                    If TypeOf (Exc) Is FileNotFoundException Then
                        ' This exception has additional information that more
                        ' precisely determines exactly why the module could not
                        ' be loaded...
                        If CType(Exc, FileNotFoundException).FusionLog <> "" Then
                            sError &= vbCrLf & vbCrLf & "Fusion Log:"
                            sError &= vbCrLf & CType(Exc, FileNotFoundException).FusionLog
                        End If
                    End If
                Next
            End If

            ' These Data keys are appended only when whoever threw the exception filled them in.
            If Not excErr.Data.Item("Calling_Method") Is Nothing AndAlso _
                excErr.Data.Item("Calling_Method") <> "" Then
                sError &= vbCrLf & vbCrLf & "Calling Method was: " & excErr.Data.Item("Calling_Method")
            End If
            If Not excErr.Data.Item("SQL_Statement") Is Nothing Then
                sError &= vbCrLf & vbCrLf & "SQL Statement was: " & excErr.Data.Item("SQL_Statement").ToString
            End If


            If Not excErr.Data.Item("ExtraInfo") Is Nothing Then
                sError &= vbCrLf & vbCrLf & excErr.Data.Item("ExtraInfo")
            End If

            ' This expands only when the caller passed its own bare method name. For example,
            ' "Save" from a class Order with parameters (id, bForce) becomes
            ' "Order.Save(id,bForce) ". Any other text is logged unchanged.
            If sSource = mfSourceCalling.GetMethod.Name Then
                sSource = mfSourceCalling.GetMethod.DeclaringType.Name & "." _
                    & mfSourceCalling.GetMethod.Name

                ' Add the source of the call to the error message
                Dim _
                    objParam() As ParameterInfo
                Dim _
                    bFirstTime As Boolean = True

                objParam = mfSourceCalling.GetMethod.GetParameters
                sSource &= "("
                For Each nxtParam As ParameterInfo In objParam
                    If Not bFirstTime Then sSource &= ","
                    sSource &= nxtParam.Name
                    bFirstTime = False
                Next
                sSource &= ") "
            End If

            ''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Don't log Database connection breaks, it fills the log file...
            Dim _
                bLogError As Boolean = True

            ' This exact text skips only the ErrorLog table. The message history and the log file
            ' or message box still get the error.
            If excErr.Message = "Database connection is broken." Then
                bLogError = False
            End If

            ' Log Error in ErrorLog Table
            If bLogError Then LogError(sSource, sError)

            _sMessageHistory &= vbCrLf & sMSG & " (Line: " & iLineNumber & ")"

            ' In file-logging mode the log file takes the place of the message box. It is never
            ' used in addition to it.
            If _bWriteToLogFile Then
                WriteToErrorLogFile(sSource, sError)
            Else
                If Not _bSuppressMessages Then MsgBox(sMSG, mbStyle, _AppTitle)
            End If

        Catch ex As Exception
            ' The fallback writes only to the history and to the file or message box. It does not
            ' call LogError, which may be what failed.
            _sMessageHistory &= vbCrLf & MethodBase.GetCurrentMethod().Name & ": " & ex.Message

            If _bWriteToLogFile Then
                WriteToErrorLogFile(MethodBase.GetCurrentMethod().Name, ex.Message)
            Else
                If Not _bSuppressMessages Then MsgBox(MethodBase.GetCurrentMethod().Name & ": " & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' This Procedure handles expected unhandled errors
    ''' </summary>
    ''' <param name="sSource">Procedure where error occured</param>
    ''' <param name="sMessage">Message that will be shown to user</param>
    ''' <param name="mbStyle">Icon to show in messagebox</param>
    ''' <remarks></remarks>
    Public Sub Err_Handler( _
            ByVal sSource As String, _
            ByVal sMessage As String, _
            Optional ByVal mbStyle As MsgBoxStyle = MsgBoxStyle.Critical)

        If _bTestingMode Then Throw New Exception(sSource & vbCrLf & sMessage)

        Try

            ''''''''''''''''''''''''''''''''''''''''''''''
            ' 1. Cleanup following an error
            ' * Clean Status Bar

            CleanStatusBar()

            ''''''''''''''''''''''''''''''''''''''''''''''''''


            ''''''''''''''''''''''''''''''''''''''''''''''''''
            ' 2. Determine whether to show error messages and
            '    the level of info to show to the user
            ''''''''''''''''''''''''''''''''''''''''''''''''''

            Dim sMSG As String = String.Empty
            Dim iLineNumber As Integer = -1
            Dim trError As StackTrace = New StackTrace(True)


            ' Try to get source code line number where error occurred.
            If trError.FrameCount > 1 Then
                ' Frame 0 of a fresh stack trace is this method itself; frame 1 is the caller.
                Dim sfFrame As StackFrame = trError.GetFrame(1)
                iLineNumber = sfFrame.GetFileLineNumber
            End If

            If _DEBUGMODE Then sMSG &= sSource & ": "

            ' LogError returns False when there is no database object or connection, or when the
            ' insert fails. In those cases the error goes to the Windows Application event log
            ' under the source "ICS".
            If Not LogError(sSource, sMessage) Then
                Try
                    If Not EventLog.SourceExists("ICS", ".") Then
                        ' Creating an event source needs administrative rights. If that fails,
                        ' the event log is skipped and the message is still recorded and shown.
                        EventLog.CreateEventSource(New EventSourceCreationData("ICS", "Application"))
                    End If

                    Using el As New EventLog("Application", ".", "ICS")
                        el.WriteEntry(sSource & vbCrLf & My.Application.Info.DirectoryPath & sMessage, EventLogEntryType.Error)
                    End Using
                Catch exLog As Exception
                End Try
            End If

            sMSG &= sMessage

            _sMessageHistory &= vbCrLf & sMSG & " (Line: " & iLineNumber & ")"

            If _bWriteToLogFile Then
                WriteToErrorLogFile(sSource, sMSG)
            Else
                If Not _bSuppressMessages Then MsgBox(sMSG, mbStyle, _AppTitle)
            End If

        Catch ex As Exception
            _sMessageHistory &= vbCrLf & MethodBase.GetCurrentMethod().Name & ":" & ex.Message

            If _bWriteToLogFile Then
                WriteToErrorLogFile(MethodBase.GetCurrentMethod().Name, ex.Message)
            Else
                If Not _bSuppressMessages Then MsgBox(MethodBase.GetCurrentMethod().Name & ": " & ex.Message)
            End If

        End Try

    End Sub
    ' Write error to Error Log Table
    Public Function LogError(ByVal sSource As String, ByVal strError As String) As Boolean

        ' INPUT:    sSource - location and name of procedure where Error occured
        '           strError - error text

        ' CREATED:  22 May 2002
        ' MODIFIED: 04 Dec 2004
        '           29 Apr 2005 - Added extra text
        Dim b As Boolean

        Try
            If _db Is Nothing Then
                Return False
            End If
            If _sApplicationVersion <> "" Then
                strError = "Version " & _sApplicationVersion & vbCrLf & strError
            End If
            ' Source text is cut to its first 250 characters before it is stored.
            If sSource.Length > 250 Then
                sSource = sSource.Substring(0, 250)
            End If

            Dim strSQL As String

            strSQL = "INSERT INTO ErrorLog("
            strSQL &= "[UserID],"
            strSQL &= "[LogWhen],"
            strSQL &= "[Error],"
            strSQL &= "[Source]"
            strSQL &= ") VALUES("
            strSQL &= UserID & vbCrLf
            strSQL &= ", " & _db.Date2SQL(Now)
            strSQL &= ", " & _db.Str2SQL(strError)
            strSQL &= ", " & _db.Str2SQL(sSource)
            strSQL &= ")" & vbCrLf

            Dim cnConnection As OleDbConnection = Nothing
            Dim cmdErrorLog As OleDbCommand = Nothing

            Try
                ' The row is written on a separate new connection, which is opened here and closed
                ' in Finally.
                cnConnection = _db.GetNewConnection
                If cnConnection Is Nothing Then
                    Return False
                End If

                cnConnection.Open()


                cmdErrorLog = New OleDbCommand(strSQL, cnConnection)
                cmdErrorLog.CommandTimeout = 600
                cmdErrorLog.ExecuteNonQuery()

                ' True only after the insert has run. Every other path returns False.
                b = True
            Catch ex As Exception
                If Not _bSuppressMessages Then MsgBox(MethodBase.GetCurrentMethod().Name & ": " & ex.Message)
            Finally
                If Not cmdErrorLog Is Nothing Then
                    cmdErrorLog.Dispose()
                End If

                If Not cnConnection Is Nothing Then
                    cnConnection.Close()
                    cnConnection.Dispose()
                End If
            End Try

            Return b

        Catch ex As Exception
            If _bWriteToLogFile Then
                WriteToErrorLogFile(MethodBase.GetCurrentMethod().Name, ex.Message)
            Else
                If Not _bSuppressMessages Then MsgBox(MethodBase.GetCurrentMethod().Name & ": " & ex.Message)
            End If

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Show message in status bar
    ''' </summary>
    ''' <param name="sMsg">Message to show</param>
    ''' <param name="mbStyle">Type of popup if msgbox style is set for status bar</param>
    ''' <remarks>
    ''' *If type is Information type status bar is used
    ''' </remarks>
    Public Function Msg_Handler( _
        ByVal sMsg As String, _
        Optional ByVal mbStyle As MsgBoxStyle = MsgBoxStyle.Information) _
        As MsgBoxResult

        ' -- Generic Message Handler
        ' METHOD:   Showing Message Text for User either in Status Bar
        '           or as Pop-up Window

        ' INPUT:    sMsg - Message to show message in pop-up window if
        '                  mbStyle <> Info
        '           mbStyle - Info or other message types

        ' CALLS:    none

        ' CREATED:  22 May 2002
        ' MODIFIED: 04 Dec 2004

        Try
            ''''''''''''''''''''''''''''''''''''''''''''''
            ' Cleanup
            ' * Clean Status Bar
            CleanStatusBar()


            ''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Messages should be displayed in either a status
            ' bar or by Message box depending on the
            ' MsgBoxMode.  If MsgBoxMode is set to vbInformation
            ' then message should be displayed in STATUS BAR
            ' otherwise message should be displayed in MESSAGEBOX

            Select Case mbStyle
                Case MsgBoxStyle.Information
                    If MessageHolderDevExpress Is Nothing Then
                        If _bSuppressMessages Then
                            LogError(MethodBase.GetCurrentMethod().Name, sMsg)
                            ' Nothing converts to 0, which matches no MsgBoxResult button. The
                            ' status-bar path also returns 0.
                            Return Nothing
                        Else
                            Return MsgBox(sMsg, mbStyle, _AppTitle)
                        End If
                    Else
                        ' An Information message goes to the status bar even when messages are
                        ' suppressed. Other styles are never shown there.
                        ShowMsgOnStatusBar(sMsg)
                    End If

                    ''''''''''''''''''''''''''''''''''''''''''''
                    ' Display text as MessageBox messages
                    ''''''''''''''''''''''''''''''''''''''''''''
                Case Else
                    If _bSuppressMessages Then
                        LogError(MethodBase.GetCurrentMethod().Name, sMsg)
                        Return Nothing
                    Else
                        Return MsgBox(sMsg, mbStyle, _AppTitle)
                    End If
            End Select

        Catch ex As Exception

            If _bWriteToLogFile Then
                WriteToErrorLogFile(MethodBase.GetCurrentMethod().Name, ex.Message)
            Else
                If Not _bSuppressMessages Then MsgBox(MethodBase.GetCurrentMethod().Name & ": " & ex.Message)
            End If

        End Try

    End Function

    ''' <summary>
    ''' Shows multilingual system message
    ''' </summary>
    ''' <param name="sMsgName">Name of System message in SysMessage table</param>
    ''' <param name="mbStyle">Type of popup if msgbox style is set for status bar</param>
    ''' <param name="sVariableData">Value that will replace variable in message text</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Overloaded method
    ''' </remarks>
    Public Function MLMsg_Handler( _
        ByVal sMsgName As String, _
        ByVal mbStyle As MsgBoxStyle, _
        ByVal ParamArray sVariableData() As String) As MsgBoxResult

        ' ABOUT:  Looks up GetMessage text given Message name

        ' INPUT:  sMsgName - unique name of Message
        Dim i As Integer


        Try
            ' Checked before the lookup, which needs the database.
            If _db Is Nothing Then
                If _bWriteToLogFile Then
                    WriteToErrorLogFile(MethodBase.GetCurrentMethod().Name, "Database object has not been set")
                Else
                    If Not _bSuppressMessages Then MsgBox("Database object has not been set", MsgBoxStyle.Exclamation)
                End If
                Exit Function
            End If

            Dim sMessage As String = GetMLMessage(sMsgName)

            ' If text find is "&&"
            ' (meant for a single "&" to show up in the message text)
            ' replace it with a special character, Chr(255), and
            ' then remove all other '&'s (they're only there for hotkey translations)
            ' Then finally convert the Chr(255) back to a '&'
            sMessage = sMessage.Replace("&&", Chr(255))
            ' Variables are put in after this, so an "&" inside a passed value stays. Any Chr(255)
            ' already in the text also comes out as "&". For example, "Save && E&xit" becomes
            ' "Save & Exit".
            sMessage = sMessage.Replace("&", "")
            sMessage = sMessage.Replace(Chr(255), "&")

            ''''''''''''''''''''''''''''''''''''''''''''''''''
            ' 4. Replace message if variables were passed
            ''''''''''''''''''''''''''''''''''''''''''''''''''

            For i = 0 To sVariableData.Length - 1
                ' Placeholders are 1-based while the array is 0-based. For example, "Saved %V1% of
                ' %V2%" with ("3", "10") gives "Saved 3 of 10".
                sMessage = sMessage.Replace("%V" & i + 1 & "%", sVariableData(i))
            Next

            ''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Messages should be displayed in either a status
            ' bar or by Message box depending on the
            ' MsgBoxMode.  If MsgBoxMode is set to vbInformation
            ' then message should be displayed in STATUS BAR
            ' otherwise message should be displayed in MESSAGEBOX
            ''''''''''''''''''''''''''''''''''''''''''''''''''

            ' When no text was found, the message name itself is shown.
            If sMessage = "" Then
                sMessage = sMsgName
            End If

            ''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Cleanup
            ' * Clean Status Bar
            CleanStatusBar()

            Select Case mbStyle
                Case MsgBoxStyle.Information
                    If MessageHolderDevExpress Is Nothing Then
                        If _bSuppressMessages Then
                            ' Unlike Msg_Handler, a suppressed message here is also added to the
                            ' message history.
                            _sMessageHistory &= vbCrLf & sMessage
                            LogError(MethodBase.GetCurrentMethod().Name, sMessage)
                            Return Nothing
                        Else
                            Return MsgBox(sMessage, mbStyle, _AppTitle)
                        End If
                    Else
                        ShowMsgOnStatusBar(sMessage)
                    End If

                Case Else
                    If _bSuppressMessages Then
                        _sMessageHistory &= vbCrLf & sMessage
                        LogError(MethodBase.GetCurrentMethod().Name, sMessage)
                        Return Nothing
                    Else
                        Return MsgBox(sMessage, mbStyle, _AppTitle)
                    End If
            End Select
        Catch ex As Exception

            If _bWriteToLogFile Then
                WriteToErrorLogFile(MethodBase.GetCurrentMethod().Name, ex.Message)
            Else
                If Not _bSuppressMessages Then MsgBox(MethodBase.GetCurrentMethod().Name & ": " & ex.Message)
            End If

        End Try

    End Function
    ''' <summary>
    ''' Replace text in system message with user given values
    ''' </summary>
    ''' <param name="sMsgName">name of system message</param>
    ''' <param name="sVariableData">Variables that will replace other text</param>
    ''' <returns>Multilingual System Message in correct language</returns>
    ''' <remarks></remarks>
    Public Function GetMLMessage( _
        ByVal sMsgName As String, _
        ByVal ParamArray sVariableData() As String) As String

        ' ABOUT:  Looks up GetMessage text given Message name

        ' INPUT:  sMsgName - unique name of Message
        Dim sMessage As String = ""
        Try
            Dim sSQL As String
            If _db.GetDatabaseType = "SQL Server" Then
                sSQL = "SELECT "
                sSQL &= " CASE WHEN M_ML.ID IS NULL THEN M.Description ELSE M_ML.Description END "
                sSQL &= " AS [Description] "
                sSQL &= " FROM "
                sSQL &= " [SysMessage] AS [M] LEFT JOIN [SysMessage_ML] AS [M_ML] "
                ' The language test sits in the join rather than in WHERE. A message with no
                ' translation for the current language therefore still returns one row, and the
                ' CASE falls back to the base Description.
                sSQL &= " ON M.ID = M_ML.SysMessageID AND M_ML.LanguageID = " & _Language.CurrentLanguageID & " "
                sSQL &= " WHERE M.[Name] = " & _db.Str2SQL(sMsgName)
            Else
                sSQL = "SELECT "
                sSQL &= " IIF (M_ML.ID IS NULL, M.Description, M_ML.Description) "
                sSQL &= " AS [Description] "
                sSQL &= " FROM "
                sSQL &= " [SysMessage] AS [M] LEFT JOIN [SysMessage_ML] AS [M_ML] "
                ' Here too the language test is part of the join, in the parentheses that Access
                ' asks for, so a message with no translation still returns its default description.
                sSQL &= " ON (M.ID = M_ML.SysMessageID AND M_ML.LanguageID = " & _Language.CurrentLanguageID & ") "
                sSQL &= " WHERE M.[Name] = " & _db.Str2SQL(sMsgName)
            End If


            Dim ds As DataSet = _db.GetDataSet(sSQL)

            If Not ds Is Nothing Then
                If ds.Tables.Count > 0 Then
                    ' "Table" is the default name a data adapter gives the first filled table. If
                    ' no message matches, sMessage stays "" and the caller decides the fallback.
                    If ds.Tables("Table").Rows.Count > 0 Then
                        With ds.Tables("Table").Rows(0)
                            sMessage = .Item("Description").ToString
                        End With
                    End If
                Else
                    ' A DataSet with no tables is treated as a failed query, and the database
                    ' object's last error is reported. A DataSet of Nothing is passed over
                    ' silently and returns "".
                    Err_Handler("GetMLMessage", _db.GetErrorException)
                End If
            End If

            ''''''''''''''''''''''''''''''''''''''''''''''''''
            ' 4. Replace message if variables were passed
            ''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim i As Integer
            For i = 0 To sVariableData.Length - 1
                sMessage = sMessage.Replace("%V" & i + 1 & "%", sVariableData(i))
            Next

            ds = Nothing

        Catch ex As Exception
            Err_Handler(MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return sMessage
    End Function

    ' Show Status Bar Text
    ' Clean up after yourself
    Public Sub ShowMsgOnStatusBar(ByVal sMsg As String)

        ' -- Generic Message Handler
        ' METHOD:   Showing Message Text for User in Status Bar
        '           and in the message history

        ' INPUT:    sMsg - Message to show

        ' CALLS:    none

        ' CREATED:  22 May 2002
        ' MODIFIED: 04 Dec 2004

        Try
            ' Without a status bar item the message is neither shown nor stored in the history.
            If _MessageHolderDevExpress Is Nothing Then Exit Sub

            _MessageHolderDevExpress.Caption = sMsg

            ' Disabling and re-enabling the timer restarts its interval. The status text is
            ' therefore cleared iCleanerInterval milliseconds after the last message, not the
            ' first.
            tmrCleaner.Enabled = False

            ' Slot 0 is never written, and positions 1 to UBound form a ring. Now is formatted
            ' with the current culture.
            _MessageHistory(iHistoryPos) = Now & " : " & sMsg
            iHistoryPos += 1

            ShowMsgOnHistoryHolder(sMsg)

            tmrCleaner.Enabled = True

            ' Wrapping happens only after the history box is refreshed. The loop there also
            ' handles iHistoryPos = 21: x runs 20 to 39, giving slots 1 to 20.
            If iHistoryPos > UBound(_MessageHistory, 1) Then _
                iHistoryPos = 1

        Catch ex As Exception
            Err_Handler(MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Sub

    Private Sub ShowMsgOnHistoryHolder(ByVal sMsg As String)
        Try
            If Not _MsgHistoryHolder Is Nothing Or _
                Not _MsgHistoryHolderDevExpress Is Nothing Then
                Dim sHistory As String = ""
                Dim i As Integer

                ' Walks every slot from 1 to UBound once, starting just after the newest entry, so
                ' the text runs from oldest to newest. For example, after slot 1 is written
                ' iHistoryPos is 2, x runs 1 to 20 and i gives 2, 3 … 20 and then 1, so the newest
                ' message ends up last.
                For x As Integer = CInt(iHistoryPos - 1) To CInt(iHistoryPos + UBound(_MessageHistory, 1) - 2)
                    i = x Mod UBound(_MessageHistory, 1) + 1

                    If Not _MessageHistory(i) Is Nothing Then
                        If _MessageHistory(i).Trim <> "" Then _
                            sHistory &= _MessageHistory(i) & vbCrLf
                    End If
                Next

                ' When both controls are set, the DevExpress memo box is used and the TextBox is
                ' left alone.
                If _MsgHistoryHolderDevExpress Is Nothing Then
                    If Not _MsgHistoryHolder Is Nothing Then
                        With _MsgHistoryHolder
                            .Text = sHistory
                            ' Moving the caret to the end and scrolling keeps the newest line in
                            ' view.
                            .SelectionStart = .Text.Length
                            .SelectionLength = 1
                            .ScrollToCaret()
                        End With
                    End If
                Else
                    With _MsgHistoryHolderDevExpress
                        .Text = sHistory
                        .SelectionStart = .Text.Length
                        .SelectionLength = 1
                        .ScrollToCaret()
                    End With
                End If
            End If
        Catch ex As Exception
            Err_Handler(MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Sub

    Private Sub CleanStatusBar()

        ' -- Clean Status Bar
        ' METHOD:   Clean Status Bar

        ' INPUT:    none
        ' CALLS:    none
        ' CREATED:  22 May 2002
        ' MODIFIED: 04 Dec 2004

        Try
            If _MessageHolderDevExpress Is Nothing Then Exit Sub
            _MessageHolderDevExpress.Caption = ""
        Catch ex As Exception
            Err_Handler(MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Sub

    ' Generate multilingual field select statement
    Public Function GenerateMLFieldStatement( _
                ByVal strFieldName As String, _
                ByVal strDefaultTable As String, _
                ByVal strMLTable As String, _
                Optional ByVal strFieldAlias As String = "") _
                As String

        ' -- Generate MultiLingual Support Query
        ' PURPOSE:  Easy function to allow userto easily create Multilingual 
        '           output without having to write complicated queries
        ' RETURN:   string value containing the SELECT statement that
        '           testrieves the MultiLingual text based on the 
        '           current LanguageID
        ' INPUT:    strFieldName - name of the field that returns multilingual text
        ' EXAMPLE:  iQuery = "SELECT " & GenerateMLFieldStatement("MenuItem", "Menu", "Menu_ML")
        ' CREATED:  22 May 2002
        ' MODIFIED: 04 Dec 2004

        Dim strBeginStatement As String = ""
        Dim strSeperateStatement As String = ""
        Dim strElseStatement As String = ""
        Dim strEndStatement As String = ""

        Try
            ' Without a database object an empty fragment is returned, so the caller's query loses
            ' this column.
            If _db Is Nothing Then Return ""

            ' The result is cached for the lifetime of this object. If the check throws, it stays
            ' -1 and is tried again on the next call.
            If _iLanguageComboShown = -1 Then 'not yet set
                CheckLanguageComboShown()
            End If

            Dim strStatement As String
            Dim strFieldNameAs As String

            If strFieldAlias.Length > 0 Then
                strFieldNameAs = strFieldAlias
            Else
                strFieldNameAs = strFieldName
            End If

            ' When the flag is No, the plain base-table column is returned and no translation
            ' table is used.
            If _iLanguageComboShown = YesNoType.No Then
                'don't bother generating all the ML join stuff, just output the original field name
                strStatement = "[" & strDefaultTable & "].[" & strFieldName & "] AS " & strFieldNameAs & ", " & vbCrLf
                Return strStatement
            End If

            ' Only "Access" and "SQL Server" are recognised. For any other type the four parts
            ' stay empty.
            Select Case _db.GetDatabaseType
                Case "Access"
                    strBeginStatement = "IIF("
                    strSeperateStatement = ","
                    strElseStatement = ","
                    strEndStatement = ")"
                Case "SQL Server"
                    strBeginStatement = "CASE WHEN"
                    strSeperateStatement = " THEN "
                    strElseStatement = " ELSE "
                    strEndStatement = "END"
            End Select


            ' This fragment only refers to the translation table. The calling query must join it
            ' itself, and limit it to the current language. For example, ("MenuItem", "Menu",
            ' "Menu_ML") on SQL Server gives CASE WHEN [Menu_ML].ID IS NULL THEN [Menu].[MenuItem]
            ' ELSE [Menu_ML].[MenuItem] END AS [MenuItem].
            strStatement = " " & strBeginStatement & " [" & strMLTable & "].ID IS NULL " & strSeperateStatement & vbCrLf
            strStatement &= "   [" & strDefaultTable & "].[" & strFieldName & "] " & vbCrLf
            strStatement &= " " & strElseStatement & vbCrLf
            strStatement &= "   [" & strMLTable & "].[" & strFieldName & "] " & vbCrLf
            ' Every returned fragment ends with ", " and a line break, so the caller must follow
            ' it with another column or strip the comma.
            strStatement &= " " & strEndStatement & " AS [" & strFieldNameAs & "], " & vbCrLf

            Return strStatement

        Catch ex As Exception
            Err_Handler(MethodBase.GetCurrentMethod().Name, ex)
            Return ""
        End Try

    End Function

    Private Sub CheckLanguageComboShown()
        Try
            Dim strSQL As String
            Dim ds As DataSet
            Dim bShow As Boolean = False
            strSQL = "SELECT FlagField1 " & _
                  "FROM Param " & _
                  "WHERE Param = 'SYS_PREFERENCES' AND Code = 'LANGCOMBO' "
            ds = _db.GetDataSet(strSQL)

            ' The database object reports Error, True or False for empty. Only False guarantees a
            ' first row to read.
            Select Case _db.DatasetIsEmpty(ds)
                Case TrueFalseErrorType.Error
                    Err_Handler(MethodBase.GetCurrentMethod().Name, _db.GetErrorException)
                Case TrueFalseErrorType.False
                    ' A query error or an empty result leaves bShow False, so the flag is cached
                    ' as No.
                    bShow = (ds.Tables(0).Rows(0).Item("FlagField1") = YesNoType.Yes)
            End Select

            If bShow Then
                _iLanguageComboShown = YesNoType.Yes
            Else
                _iLanguageComboShown = YesNoType.No
            End If
        Catch ex As Exception
            Err_Handler(MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Sub

    Private Sub WriteToErrorLogFile(ByVal sSource As String, ByVal sMessage As String)

        ' METHOD:   1. Open error file
        '           2. Write error to error log file

        ' INPUT:    sSource - Location where error occurred
        '           sMsg - Error Message

        ' CALLS:    none

        ' CREATED:  12 Nov 1998
        ' MODIFIED: 06 Dec 2004
        '           18 May 2007 - Moved from main library

        Try
            If _sApplicationVersion <> "" Then
                sMessage = "Version " & _sApplicationVersion & vbCrLf & sMessage
            End If

            If _UserID > 0 Then
                ' The user tag is added only for positive user IDs.
                _LogProcessor.WriteSystemLog(eLogType.SystemError, sSource, sMessage, "UserID:" & _UserID)
            Else
                _LogProcessor.WriteSystemLog(eLogType.SystemError, sSource, sMessage, "")
            End If

        Catch ex As Exception

        End Try
    End Sub

    Public Function IsReleaseDatabase() As Boolean
        Try
            Dim objDs As DataSet
            Dim strSQL As String = " SELECT"
            ' isnull is SQL Server syntax. The first column of the first row is converted to
            ' Boolean.
            strSQL &= " isnull(IsReleaseDatabase, 0)"
            strSQL &= " FROM SystemInfo"
            objDs = _db.GetDataSet(strSQL)
            If _db.DatasetIsEmpty(objDs) = TrueFalseErrorType.False Then
                Return objDs.Tables(0).Rows(0).Item(0)
            Else
                Return False
            End If
        Catch ex As Exception
            ' After an exception the function ends without a Return and so gives False.
            Err_Handler(MethodBase.GetCurrentMethod().Name, ex)
        End Try
    End Function
End Class
