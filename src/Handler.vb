Imports System.Reflection
Imports System.ComponentModel
Imports System.Windows.Forms
Imports DevExpress.XtraBars
Imports DevExpress.Utils
Imports ICS_DX_Controls
Imports DevExpress.XtraEditors
Imports System.Diagnostics

''' <summary>
''' Gathers the application's error and message reporting in one object: exceptions and texts
''' are recorded in a database ErrorLog table, the Windows event log or a log file, and then
''' shown in a DevExpress message box or a status-bar caption. Message names are looked up as
''' translated SysMessage text with %Vn% placeholders filled in, and a helper writes SQL that
''' prefers a translated column over its default. Status-bar messages go into a 20-slot ring
''' that is mirrored to an optional textbox, and a timer clears the caption after each one. The
''' database, language and holder controls must be assigned through properties before those
''' paths work.
''' </summary>
Public Class Handler
    Implements IHandler

    Private _AppTitle As String
    Private _DEBUGMODE As Boolean
    ''' <summary>
    ''' Next slot of _MessageHistory to write. It starts at 1, and ShowMsgOnStatusBar wraps it
    ''' back to 1 after the upper bound, so slot 0 is never written and the ring uses slots 1
    ''' through 20.
    ''' </summary>
    Private iHistoryPos As Long = 1
    ''' <summary>
    ''' Declared with upper bound 20, which gives indices 0 to 20. Each entry is a timestamped
    ''' status-bar message; unwritten slots stay Nothing and are skipped when the history text
    ''' is built.
    ''' </summary>
    Private _MessageHistory(20) As String
    ''' <summary>
    ''' Status-bar item whose caption shows the latest message. When it is Nothing, Information
    ''' messages fall back to a message box and ShowMsgOnStatusBar does nothing.
    ''' </summary>
    Private _MessageHolderDevExpress As BarStaticItem = Nothing

    ''' <summary>
    ''' Clears the status-bar caption once per message: ShowMsgOnStatusBar restarts it, and its
    ''' Tick handler clears the caption and turns the timer off again. WithEvents is what
    ''' wires tmrCleaner_Tick to it. A Windows Forms timer ticks on the thread that enabled
    ''' it, the UI thread, so the caption and the boxes are never touched from another thread.
    ''' </summary>
    Private WithEvents tmrCleaner As New System.Windows.Forms.Timer

    Private _MsgHistoryHolder As TextBox = Nothing
    Private _MsgHistoryHolderDevExpress As ICS_DX_Memobox = Nothing


    'database stuff
    Private _db As ICS.Interfaces.IDatabaseInterface
    ''' <summary>
    ''' Supplies CurrentLanguageID for the SysMessage lookup in GetMLMessage.
    ''' </summary>
    Private _Language As ILanguage
    ''' <summary>
    ''' Written into every ErrorLog row, and added to log-file entries when it is above 0.
    ''' </summary>
    Private _UserID As Integer
    Private _UserName As String
    Private _SecurityObject As ISecurityInterface
    Private _ApplicationObject As iGetForm
    Private _MultiLingualObject As Multilingual.iProcessor

    'new properties
    Private _bSuppressMessages As Boolean
    Private _bTestingMode As Boolean
    Private _bStoreMessageInHistory As Boolean = False ' not needed - just keep logging errors - Handler class populates a message history already
    ''' <summary>
    ''' Running text of every error and suppressed message, each on a new line. Err_Handler and
    ''' the suppressed message paths append to it, and reading GetMessageHistory hands it over
    ''' and empties it.
    ''' </summary>
    Private _sMessageHistory As String = ""
    Private _sSessionName As String = ""

    ''' <summary>
    ''' Cached language-combo setting. The value -1 marks it as not yet read, so
    ''' GenerateMLFieldStatement queries the Param table only until CheckLanguageComboShown
    ''' stores a result.
    ''' </summary>
    Private _iLanguageComboShown As ICS.Enums.YesNoType = -1

    ''' <summary>
    ''' Created in the constructor with this handler passed in.
    ''' </summary>
    Public Registry As clsRegistry

    ''' <summary>
    ''' When True, errors and reporting failures go to the log file instead of a message box.
    ''' Only the constructor sets it.
    ''' </summary>
    Private _bWriteToLogFile As Boolean = False
    Private _sErrorLogFileName As String = ""

    ''' <summary>
    ''' Created only when file logging is requested in the constructor; otherwise Nothing.
    ''' </summary>
    Private _LogProcessor As LogSystem.Processor

    Public _ServerInterface As ICS.Interfaces.SystemLibraryInterface

    ''' <summary>
    ''' When not empty, this is prefixed as a Version line to every database and file log entry.
    ''' </summary>
    Public Property _sApplicationVersion As String = "" Implements IHandler._sApplicationVersion

    Public Sub New(ByVal sApplicationTitle As String,
                   ByVal DEBUGMODE As Boolean,
                   Optional ByVal iCleanerInterval As Long = 15000,
                   Optional ByVal bWriteToLogFile As Boolean = False,
                   Optional ByVal sErrorLogFileName As String = "Log.dat",
                   Optional ByVal sApplicationVersion As String = "")
        ' Any exception during setup is swallowed, and the fields not yet reached keep their
        ' defaults.
        Try
            _AppTitle = sApplicationTitle
            _DEBUGMODE = DEBUGMODE

            Registry = New clsRegistry(Me)

            With tmrCleaner
                ' The interval is in milliseconds, so the default 15000 clears the status bar
                ' 15 seconds after a message. Because the timer is enabled here, it also ticks
                ' once before any message is shown.
                .Interval = iCleanerInterval
                .Enabled = True
            End With

            If (bWriteToLogFile = True) Then
                ' Only file-logging handlers get a processor; WriteToErrorLogFile is reached
                ' only when _bWriteToLogFile is True.
                _LogProcessor = New LogSystem.Processor(sErrorLogFileName)
            End If

            ' Set after the processor exists, so a handler whose processor failed still shows
            ' its errors.
            _bWriteToLogFile = bWriteToLogFile

            _sApplicationVersion = sApplicationVersion

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Property that allows the other modules access to the same 
    ''' array to show the message history in one place for the user
    ''' We would probably need a clearinghouse for all the notices
    ''' throughout the interface and then we could add a refresh 
    ''' method to store whatever notices are currently available.
    ''' </summary>
    Public Property MessageHistory() As String() Implements IHandler.MessageHistory
        Get
            ' Returns the live array, not a copy, so other modules see and can change the same
            ' entries that the status bar writes.
            MessageHistory = _MessageHistory
        End Get
        Set(ByVal Value As String())
            ' Replacing the array changes the ring size. ShowMsgOnStatusBar and
            ' ShowMsgOnHistoryHolder wrap on the UBound of whatever array is current, while
            ' iHistoryPos keeps its old value.
            _MessageHistory = Value
        End Set
    End Property

    ''' <summary>
    ''' Property that allows other modules to use one textbox as 
    ''' clearinghouse for the messages from the Module Handlers.
    ''' Can be done with one of the MsgHistoryHolder property or 
    ''' the MsgHistoryHolderDevExpress property.
    ''' When using an IcsDevExpress control, use the 
    ''' MsgHistoryHolderDevExpress property
    ''' </summary>
    Public Property MsgHistoryHolderDevExpress() As ICS_DX_Memobox Implements IHandler.MsgHistoryHolderDevExpress
        Get
            MsgHistoryHolderDevExpress = _MsgHistoryHolderDevExpress
        End Get
        Set(ByVal Value As ICS_DX_Memobox)
            _MsgHistoryHolderDevExpress = Value
        End Set
    End Property

    ''' <summary>
    ''' Property that allows other modules to use one textbox as 
    ''' clearinghouse for the messages from the Module Handlers.
    ''' Can be done with one of the MsgHistoryHolder property or 
    ''' the MsgHistoryHolderDevExpress property.
    ''' When using a standard VB textbox, use the MsgHistoryHolder property
    ''' </summary>
    Public Property MsgHistoryHolder() As TextBox Implements IHandler.MsgHistoryHolder
        Get
            MsgHistoryHolder = _MsgHistoryHolder
        End Get
        Set(ByVal Value As TextBox)
            _MsgHistoryHolder = Value
        End Set
    End Property

    ''' <summary>
    ''' Property that allows the other modules access to the same 
    ''' message holder, the one that resides on the main frame
    ''' </summary>
    Public Property MessageHolderDevExpress() As BarStaticItem Implements IHandler.MessageHolderDevExpress
        Get
            MessageHolderDevExpress = _MessageHolderDevExpress
        End Get
        Set(ByVal Value As BarStaticItem)
            _MessageHolderDevExpress = Value
        End Set
    End Property

    ''' <summary>
    ''' Property that will hold the database object.  The database
    ''' object should be initiated in the main life of the application
    ''' and this property will set the value of the private variable
    ''' used to reference it for all the other modules
    ''' </summary>
    Public Property DatabaseObject() As ICS.Interfaces.IDatabaseInterface Implements IHandler.DatabaseObject
        Get
            DatabaseObject = _db
        End Get
        Set(ByVal Value As ICS.Interfaces.IDatabaseInterface)
            _db = Value
        End Set
    End Property

    ''' <summary>
    ''' Property that will hold the Language object.  The Language 
    ''' object should be initiated in the main life of the application
    ''' and this property will set the value of the private variable
    ''' used to reference it for all the other modules
    ''' </summary>
    Public Property Language() As ILanguage Implements IHandler.Language
        Get
            Language = _Language
        End Get
        Set(ByVal Value As ILanguage)
            _Language = Value
        End Set
    End Property

    ''' <summary>
    ''' Property that will hold the UserID.  The UserID
    ''' will be set after the user signs on and will be used in 
    ''' this object to populate the UserID reference in the tables
    ''' </summary>
    Public Property UserID() As Integer Implements IHandler.UserID
        Get
            UserID = _UserID
        End Get
        Set(ByVal Value As Integer)
            _UserID = Value
        End Set
    End Property

    ''' <summary>
    ''' Property that will hold the username.  The username
    ''' will be set after the user signs on and will be used by 
    ''' other modules (not the handler) to display the username
    ''' </summary>
    Public Property UserName() As String Implements IHandler.UserName
        Get
            UserName = _UserName
        End Get
        Set(ByVal Value As String)
            _UserName = Value
        End Set
    End Property

    ''' <summary>
    ''' Property that will hold the APPLICATION Object.  The APPLICATION Object
    ''' should be initiated in the main life of the application
    ''' and this property will set the value of the private variable
    ''' used to reference it for all the other modules.  This gives the
    ''' Handler access to the APPLICATION object - it is used for
    ''' the form factory that retrieves and opens forms
    ''' </summary>
    Public Property ApplicationObject() As iGetForm Implements IHandler.ApplicationObject
        Get
            ApplicationObject = _ApplicationObject
        End Get
        Set(ByVal Value As iGetForm)
            _ApplicationObject = Value
        End Set
    End Property

    ''' <summary>
    ''' Property that will hold the Security Object.  The Security 
    ''' object should be initiated in the main life of the application
    ''' and this property will set the value of the private variable
    ''' used to reference it for all the other modules
    ''' </summary>
    Public Property SecurityObject() As ISecurityInterface Implements IHandler.SecurityObject
        Get
            SecurityObject = _SecurityObject
        End Get
        Set(ByVal Value As ISecurityInterface)
            _SecurityObject = Value
        End Set
    End Property

    ''' <summary>
    ''' Property that will hold the MultiLingual object.  The MultiLingual
    ''' object should be initiated in the main life of the application
    ''' and this property will set the value of the private variable
    ''' used to reference it for all the other modules
    ''' </summary>
    Public Property MultiLingualObject() As Multilingual.iProcessor Implements IHandler.MultiLingualObject
        Get
            MultiLingualObject = _MultiLingualObject
        End Get
        Set(ByVal Value As Multilingual.iProcessor)
            _MultiLingualObject = Value
        End Set
    End Property

    Public ReadOnly Property LogProcessor() As LogSystem.Processor Implements IHandler.LogProcessor
        Get
            ' Nothing unless the handler was constructed with file logging turned on.
            LogProcessor = _LogProcessor
        End Get
    End Property

    ''' <summary>
    ''' Flag that suppresses all message boxes in the handler
    ''' </summary>
    Public Property SuppressMessages() As Boolean Implements IHandler.SuppressMessages
        Get
            ' When True, message boxes are skipped. Errors are still logged, and Msg_Handler
            ' and the ML message paths write the text to the database instead of showing it.
            ' It also lets Err_Handler go on past an OutOfMemoryException instead of
            ' rethrowing it.
            Return _bSuppressMessages
        End Get
        Set(ByVal value As Boolean)
            _bSuppressMessages = value
        End Set
    End Property

    Public Property TestingMode() As Boolean Implements IHandler.TestingMode
        Get
            ' When True, both Err_Handler overloads throw instead of logging or showing
            ' anything, so test runs stop at the first reported error.
            Return _bTestingMode
        End Get
        Set(ByVal value As Boolean)
            _bTestingMode = value
        End Set
    End Property

    Public Property StoreMessageInHistory() As Boolean Implements IHandler.StoreMessageInHistory
        Get
            Return _bStoreMessageInHistory
        End Get
        Set(ByVal value As Boolean)
            _bStoreMessageInHistory = value
        End Set
    End Property

    Public ReadOnly Property GetMessageHistory() As String Implements IHandler.GetMessageHistory
        Get
            ' Reading this property drains the buffer: the text is returned and the field is
            ' reset, so a second read right after returns an empty string.
            Dim sRet As String = _sMessageHistory
            _sMessageHistory = ""
            Return sRet
        End Get
    End Property

    ''' <summary>
    ''' Property that will hold the ServerInterface.
    ''' </summary>
    Public Property ServerInterface As ICS.Interfaces.SystemLibraryInterface Implements IHandler.ServerInterface
        Get
            Return _ServerInterface
        End Get
        Set(ByVal value As ICS.Interfaces.SystemLibraryInterface)
            _ServerInterface = value
        End Set
    End Property

    ''' <summary>
    ''' Property that will hold the name of the current session
    ''' </summary>
    Public Property SessionName() As String Implements IHandler.SessionName
        Get
            Return _sSessionName
        End Get
        Set(ByVal value As String)
            _sSessionName = value
        End Set
    End Property

    ''' <summary>
    ''' Event that set the statusbar msg holder back to an empty string.
    ''' It is set to clean the statusbar a few seconds after each use
    ''' </summary>
    Private Sub tmrCleaner_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrCleaner.Tick
        ' Runs each time the interval passes while the timer is enabled. Turning the timer off
        ' here makes it fire once per message, until ShowMsgOnStatusBar enables it again.
        Try
            CleanStatusBar()
            tmrCleaner.Enabled = False
        Catch ex As Exception
            Err_Handler("tmrCleaner_Tick", ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Sub Err_HandlerCSharp(ByVal sSource As String, ByVal excErr As Exception)
        ' Passes sSource through unchanged. Err_Handler sees this method as its caller and
        ' looks one stack frame further up for the real one.
        Err_Handler(sSource, excErr)
    End Sub

    ''' <summary>
    ''' Handles all the error messages that come thru here.  Each error
    ''' can be handled slightly differently here even though it really
    ''' will mainly consist of either a msgbox or statusbar msg (both 
    ''' direct the human to the location of the error, the trace only helps
    ''' out the programmer when the msgbox is clicked and the message jumps to
    ''' the line in the code where the error initiated).  We will issue a logging
    ''' event for recording and debugging errors later on
    ''' </summary>
    Public Sub Err_Handler(ByVal sSource As String,
                           ByRef excErr As Exception,
                           Optional ByVal mbStyle As MsgBoxStyle = MsgBoxStyle.Critical) Implements IHandler.Err_Handler

        ' Out-of-memory errors are rethrown before any logging unless messages are suppressed;
        ' when suppressed, they take the normal path below.
        If TypeOf (excErr) Is OutOfMemoryException And Not _bSuppressMessages Then
            Throw excErr
        End If

        ' Testing mode rethrows every exception. It is checked after the memory test, so it
        ' applies whether or not messages are suppressed.
        If Me._bTestingMode Then
            Throw excErr
        End If

        Try
            ' A thread abort ends the method quietly: nothing is logged, recorded or shown,
            ' and the status bar is left as it is.
            If (TypeOf (excErr) Is System.Threading.ThreadAbortException) Then 'hack because the thread is aborted on notification
                Exit Sub
            End If

            ' Clears any status-bar caption before the error is reported.
            CleanStatusBar()
            Dim sMessage As String = String.Empty
            Dim sStackTrace As String
            ' Frame 1 is the method that called Err_Handler. It is used further down to expand
            ' sSource into a full method signature.
            Dim sf As New StackFrame(1)
            Dim LineNumber As Integer = -1

            If (sf.GetMethod().Name = "Err_HandlerCSharp") Then
                ' Calls routed through Err_HandlerCSharp add one frame, so the real caller is
                ' two frames up.
                sf = New StackFrame(2)
            End If

            If (Not excErr Is Nothing) Then
                ' A trace built from the exception starts at the frame that threw it, so
                ' LineNumber is the source line of the throw. It stays -1 for a null exception
                ' or one with no frames, and GetFileLineNumber gives 0 when no symbol file is
                ' available.
                Dim sTrace As New StackTrace(excErr, True)
                If (sTrace.FrameCount > 0) Then
                    Dim sFrame As StackFrame = sTrace.GetFrame(0)
                    LineNumber = sFrame.GetFileLineNumber
                End If
            End If

            If (excErr Is Nothing OrElse String.IsNullOrEmpty(excErr.Message)) Then
                ' excErr is ByRef, so the caller's variable is replaced by this empty
                ' exception too. The text shown is then just sSource, without the debug
                ' prefix.
                excErr = New Exception("")
                sMessage = sSource
            Else
                ' In debug mode the source is shown ahead of the text, for example Save:
                ' Timeout expired.
                If _DEBUGMODE Then sMessage = sMessage & sSource & ": "
                sMessage = sMessage & excErr.Message
            End If

            ' sStackTrace is the detail that goes to the database or log file, while sMessage
            ' is the short text for the user. ToString includes the type, message, inner
            ' exceptions and stack.
            sStackTrace = excErr.ToString
            If (TypeOf (excErr) Is Reflection.ReflectionTypeLoadException) Then
                ' A type-load failure keeps its real causes in LoaderExceptions, so each
                ' loader message is appended. The fusion log of any missing file is added as
                ' well when one was captured.
                sStackTrace += vbCrLf & vbCrLf & "Load Exceptions were:"
                For Each loadEx As Exception In CType(excErr, Reflection.ReflectionTypeLoadException).LoaderExceptions
                    sStackTrace += loadEx.Message
                    If TypeOf (loadEx) Is IO.FileNotFoundException Then
                        If (CType(loadEx, IO.FileNotFoundException).FusionLog <> "") Then
                            sStackTrace += vbCrLf & vbCrLf & "Fusion Log:"
                            sStackTrace += vbCrLf & CType(loadEx, IO.FileNotFoundException).FusionLog
                        End If
                    End If
                Next
            End If

            ' Callers can attach context through the exception's Data dictionary.
            ' Calling_Method, SQL_Statement and ExtraInfo are each appended to the logged
            ' detail when present.
            If Not (excErr.Data("Calling_Method") Is Nothing) AndAlso excErr.Data("Calling_Method") <> "" Then
                sStackTrace = sStackTrace & vbCrLf & vbCrLf & "Calling Method was: " & excErr.Data("Calling_Method")
            End If

            If Not excErr.Data("SQL_Statement") Is Nothing Then
                sStackTrace = sStackTrace & vbCrLf & vbCrLf & "SQL Statement was: " & excErr.Data("SQL_Statement").ToString
            End If

            If Not excErr.Data("ExtraInfo") Is Nothing Then
                sStackTrace = sStackTrace & vbCrLf & vbCrLf & excErr.Data("ExtraInfo")
            End If

            ' Types are matched by exact type name, so subclasses are not included. For these
            ' types the current call stack is added too, which shows the path into the handler
            ' rather than only the throw site.
            If excErr.GetType.Name = "Exception" Or
                   excErr.GetType.Name = "OleDbException" Or
                   excErr.GetType.Name = "InvalidOperationException" Then
                sStackTrace = sStackTrace & vbCrLf & Environment.StackTrace
            End If

            ' When sSource is just the caller's method name, it is expanded to type, method
            ' and parameter names. For example, a method Save(id, name) in CustomerForm
            ' reported as Save becomes CustomerForm.Save(id,name) followed by a space. Any
            ' other sSource is left as given.
            If (sSource = sf.GetMethod().Name) Then
                sSource = sf.GetMethod().DeclaringType.Name & "." & sf.GetMethod().Name
                Dim Parameters() As ParameterInfo
                Dim bNeedComma As Boolean = True
                Parameters = sf.GetMethod.GetParameters()
                sSource = sSource & "("
                For Each pOption As ParameterInfo In Parameters
                    ' bNeedComma starts True and turns False after the first parameter, so
                    ' commas go between names and never before the first one.
                    If Not bNeedComma Then
                        sSource = sSource & ","
                    End If
                    sSource = sSource & pOption.Name
                    bNeedComma = False
                Next
                sSource = sSource & ") "
            End If

            Dim bCanLog As Boolean = True

            ' Matched by exact message text; with a broken connection the database insert is
            ' not attempted.
            If (excErr.Message = "Database connection is broken.") Then
                bCanLog = False
            End If

            If bCanLog Then
                LogError(sSource, sStackTrace)
            End If

            ' The history line carries the user text and the line number, for example Timeout
            ' expired (Line: 42).
            _sMessageHistory = _sMessageHistory & vbCrLf & sMessage & " (Line: " & LineNumber & ")"

            ' File logging and the message box are exclusive: a file-logging handler never
            ' shows a box here, whether or not messages are suppressed. The database log above
            ' is written in both cases.
            If (_bWriteToLogFile = True) Then

                WriteToErrorLogFile(sSource, sStackTrace)

            Else

                If Not _bSuppressMessages Then
                    ShowXtraMessageBox(sMessage, mbStyle, _AppTitle)
                End If

            End If

        Catch e As Exception
            ' A failure while reporting is itself recorded through the history, file or box
            ' paths, but never through Err_Handler again. GetCurrentMethod gives this method's
            ' own name, Err_Handler.
            _sMessageHistory = _sMessageHistory & vbCrLf & MethodBase.GetCurrentMethod.Name & ": " & e.Message
            If (_bWriteToLogFile = True) Then

                WriteToErrorLogFile(MethodBase.GetCurrentMethod.Name, e.Message)

            Else

                If Not _bSuppressMessages Then
                    ShowXtraMessageBox(MethodBase.GetCurrentMethod.Name & ": " & e.Message, MsgBoxStyle.Information)
                End If

            End If
        End Try
    End Sub

    ''' <summary>
    ''' Handles all the error messages that come thru here - 
    ''' usually these messages are straight messages that do not
    ''' come directly from the data layer, so there is less information
    ''' available to report - this line handles missing stuff
    ''' </summary>
    Public Sub Err_Handler(ByVal sSource As String,
                           ByVal sMessage As String,
                           Optional ByVal mbStyle As MsgBoxStyle = MsgBoxStyle.Critical) Implements IHandler.Err_Handler

        ' Testing mode turns the plain message into an exception that carries the source and
        ' the text on separate lines.
        If Me._bTestingMode Then
            Throw New Exception(sSource & vbCrLf & sMessage)
        End If

        Try

            CleanStatusBar()
            Dim Message As String = String.Empty

            Dim LineNumber As Integer = -1
            Dim sTrace As New StackTrace(True)

            ' Frame 0 is this method; frame 1 is its caller.
            If (sTrace.FrameCount > 1) Then
                Dim sFrame As StackFrame = sTrace.GetFrame(1)
                LineNumber = sFrame.GetFileLineNumber
            End If

            ' As in the exception overload, debug mode puts the source ahead of the text shown
            ' to the user. The database log below still gets the bare sMessage.
            If _DEBUGMODE Then Message = Message & sSource & ": "

            ' When the database log cannot be written, for instance because no database object
            ' is set yet, the message goes to the Windows Application event log under the ICS
            ' source instead. That source is created on first use. Without the rights for that,
            ' the event log is skipped and the message is still recorded and shown below.
            If (LogError(sSource, sMessage) = False) Then

                Try
                    If Not EventLog.SourceExists("ICS") Then
                        EventLog.CreateEventSource(New EventSourceCreationData("ICS", "Application"))
                    End If
                    Using log As New EventLog("Application", ".", "ICS")

                        log.WriteEntry(sSource & vbCrLf &
                        My.Application.Info.DirectoryPath & sMessage, EventLogEntryType.Error)

                    End Using
                Catch ex As Exception
                End Try

            End If

            Message = Message & sMessage

            ' Recorded in the history in the same format as the exception overload.
            _sMessageHistory = _sMessageHistory & vbCrLf & Message & " (Line: " & LineNumber & ")"

            If (_bWriteToLogFile = True) Then

                ' The file entry gets the user text including the debug prefix, not the bare
                ' message that the database received.
                WriteToErrorLogFile(sSource, Message)

            Else

                If Not _bSuppressMessages Then
                    ShowXtraMessageBox(Message, mbStyle, _AppTitle)
                End If

            End If

        Catch e As Exception
            ' Any failure ends up here and is reported without calling Err_Handler again.
            _sMessageHistory = _sMessageHistory & vbCrLf & MethodBase.GetCurrentMethod.Name & ":" & e.Message
            If (_bWriteToLogFile = True) Then

                WriteToErrorLogFile(MethodBase.GetCurrentMethod.Name, e.Message)

            Else

                If Not _bSuppressMessages Then
                    ShowXtraMessageBox(MethodBase.GetCurrentMethod.Name & ": " & e.Message, MsgBoxStyle.Information)
                End If

            End If
        End Try

    End Sub

    ''' <summary>
    ''' Sub that will log an error to the database.  This is the
    ''' best way to find bugs in a distributed system.  It is also
    ''' and excellent way for tech support to gtet a log to recall
    ''' error messages that users describe on the phone/email - as
    ''' they are much more accurate than a user could supply 
    ''' </summary>
    Public Function LogError(ByVal sSource As String, ByVal strError As String) As Boolean Implements IHandler.LogError
        ' Returns True only after the insert runs without error. It returns False when there
        ' is no database, no connection could be made, or anything throws.
        Try
            Dim strSQL As String
            Dim bResult As Boolean = False

            'if we can't get at the database, get out of here
            If _db Is Nothing Then Return False

            'get the version of the app if the programmer has supplied it
            If (_sApplicationVersion <> "") Then
                ' The version goes on its own first line of the stored error text.
                strError = "Version " & _sApplicationVersion & vbCrLf & strError
            End If

            'make sure source isn't the length of a small novel - database will barf
            If sSource.Length > 250 Then
                ' A source longer than 250 characters is cut to its first 250. A Nothing
                ' source fails on Length and ends in the Catch, returning False.
                sSource = sSource.Substring(0, 250) ' first 250 characters
            End If

            'build the string
            strSQL = "INSERT INTO ErrorLog("

            strSQL += "[UserID],"
            strSQL += "[LogWhen],"
            strSQL += "[Error],"
            strSQL += "[Source]"

            'values
            strSQL += ") VALUES("
            ' Values are passed as parameters, so quotes or SQL in the error text are stored
            ' as ordinary text.
            strSQL += "@UserID" & vbCrLf
            strSQL += ", @LogWhen"
            strSQL += ", @Error"
            strSQL += ", @Source"
            strSQL += ")" & vbCrLf

            ' The connection from GetNewConnection is opened here and disposed when the Using
            ' block ends. A Nothing connection returns False before anything is sent.
            Using objConn As Microsoft.Data.SqlClient.SqlConnection = _db.GetNewConnection
                If objConn Is Nothing Then Return False
                objConn.Open()
                Using objCmd As New Microsoft.Data.SqlClient.SqlCommand(strSQL, objConn)
                    ' The timeout is in seconds, so the insert may wait up to ten minutes.
                    objCmd.CommandTimeout = 600
                    objCmd.Parameters.AddWithValue("@UserID", UserID)
                    ' LogWhen is the local time of this machine, not the database server's.
                    objCmd.Parameters.AddWithValue("@LogWhen", Now)
                    ' A Nothing error text is stored as an empty string.
                    objCmd.Parameters.AddWithValue("@Error", If(strError, ""))
                    objCmd.Parameters.AddWithValue("@Source", sSource)
                    objCmd.ExecuteNonQuery()
                    ' Set once ExecuteNonQuery returns, whatever row count it reports.
                    bResult = True
                End Using
            End Using
            Return bResult

        Catch e As Exception
            ' Failures here are reported straight to the file or a box; going through
            ' Err_Handler would call LogError again.
            If (_bWriteToLogFile = True) Then

                WriteToErrorLogFile(MethodBase.GetCurrentMethod.Name, e.Message)

            Else

                If Not _bSuppressMessages Then
                    ShowXtraMessageBox(MethodBase.GetCurrentMethod.Name & ": " & e.Message, MsgBoxStyle.Information)
                End If

            End If

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sub that receives a message from the various modules,
    ''' with or without a messagebox style, and sends it on
    ''' to the sub that will put it onto the screen using a
    ''' message holder, the best practices recommend using a 
    ''' statusbar widget and message to do the job.  Thus this subroutine 
    ''' has been redirected to a general notification sub
    ''' </summary>
    Public Function Msg_Handler(ByVal sMsg As String,
                                Optional ByVal mbStyle As MsgBoxStyle = MsgBoxStyle.Information,
                                Optional drDisableButton As DialogResult = DialogResult.None) As MsgBoxResult Implements IHandler.Msg_Handler
        Try
            CleanStatusBar()

            ' Only the exact Information style can go to the status bar. A combined style such
            ' as Information Or YesNo, or any other style, goes to a message box.
            If mbStyle = MsgBoxStyle.Information Then
                ' Without a status-bar holder, an Information message is shown as a box, or
                ' logged when messages are suppressed.
                If MessageHolderDevExpress Is Nothing Then
                    If _bSuppressMessages Then
                        LogError(MethodBase.GetCurrentMethod.Name, sMsg)
                        ' Returning Nothing gives callers the default MsgBoxResult value,
                        ' which matches none of the button results.
                        Return Nothing
                    End If
                    ' The title is the application title given to the constructor.
                    ' drDisableButton greys out that button if the box has it.
                    Return ShowXtraMessageBox(sMsg, mbStyle, _AppTitle, Nothing, disableButton:=drDisableButton)
                Else
                    ' Status-bar messages return the default result, because the function ends
                    ' without a Return.
                    ShowMsgOnStatusBar(sMsg)
                End If
            Else
                If _bSuppressMessages Then
                    LogError(MethodBase.GetCurrentMethod.Name, sMsg)
                    Return Nothing
                End If
                Return ShowXtraMessageBox(sMsg, mbStyle, _AppTitle, Nothing, disableButton:=drDisableButton)
            End If
        Catch e As Exception
            ' On failure the error is reported directly, and the function also returns the
            ' default result.
            If (_bWriteToLogFile = True) Then

                WriteToErrorLogFile(MethodBase.GetCurrentMethod.Name, e.Message)

            Else

                If Not _bSuppressMessages Then
                    ShowXtraMessageBox(MethodBase.GetCurrentMethod.Name & ": " & e.Message, MsgBoxStyle.Information)
                End If

            End If
        End Try
    End Function

    Public Function MLMsg_Handler(ByVal sMsgName As String,
                       ByVal mbStyle As MsgBoxStyle,
                       ByVal ParamArray sVariableData() As String) As MsgBoxResult Implements IHandler.MLMsg_Handler
        ' Passing Nothing for the DialogResult gives DialogResult.None, so no button is
        ' disabled.
        Return Internal_MLMsg_Handler(sMsgName, mbStyle, Nothing, sVariableData)
    End Function

    Public Function MLMsg_Handler_Extra(ByVal sMsgName As String,
                       ByVal mbStyle As MsgBoxStyle,
                       ByVal drDisableButton As DialogResult,
                       ByVal ParamArray sVariableData() As String) As MsgBoxResult Implements IHandler.MLMsg_Handler_Extra
        Return Internal_MLMsg_Handler(sMsgName, mbStyle, drDisableButton, sVariableData)
    End Function

    Private Function Internal_MLMsg_Handler(ByVal sMsgName As String,
                       ByVal mbStyle As MsgBoxStyle,
                       ByVal drDisableButton As DialogResult,
                       ByVal ParamArray sVariableData() As String) As MsgBoxResult
        Dim i As Integer
        Dim sMsg As String
        Try

            ' With no database set, the notice about it is reported in place of the message,
            ' before the lookup that needs the database, and the function returns the default
            ' result.
            If _db Is Nothing Then

                If (_bWriteToLogFile = True) Then

                    WriteToErrorLogFile(MethodBase.GetCurrentMethod.Name, "Database object has not been set")

                Else

                    If Not _bSuppressMessages Then
                        ShowXtraMessageBox("Database object has not been set", MsgBoxStyle.Exclamation, disableButton:=drDisableButton)
                    End If

                End If

                Exit Function
            End If

            ' GetMLMessage is called without variable data here; the placeholders are filled
            ' in the loop below. Placeholders are 1-based: with sVariableData holding 5, the
            ' text Saved %V1% rows becomes Saved 5 rows.
            sMsg = GetMLMessage(sMsgName)

            ' Ampersands in the message text follow caption rules: a doubled && becomes one
            ' literal &, and a single & is dropped, so &Save && Exit turns into Save & Exit.
            ' Any ÿ already in the text also comes out as &, because ÿ holds the doubled
            ' ampersands during the swap. The variable data is put in after, so its & stay.
            sMsg = sMsg.Replace("&&", "ÿ")
            sMsg = sMsg.Replace("&", "")
            sMsg = sMsg.Replace("ÿ", "&")
            For i = 0 To sVariableData.Length - 1
                sMsg = sMsg.Replace("%V" & (i + 1) & "%", sVariableData(i))
            Next

            ' An empty translation falls back to the message name itself, so a missing
            ' SysMessage row still shows something.
            If sMsg = "" Then sMsg = sMsgName

            CleanStatusBar()

            ' Routing by style matches Msg_Handler, except that suppressed messages are also
            ' appended to _sMessageHistory here.
            If mbStyle = MsgBoxStyle.Information Then
                If MessageHolderDevExpress Is Nothing Then
                    If _bSuppressMessages Then
                        _sMessageHistory = _sMessageHistory & vbCrLf & sMsg
                        LogError(MethodBase.GetCurrentMethod.Name, sMsg)
                        Return Nothing
                    End If

                    Return ShowXtraMessageBox(sMsg, mbStyle, _AppTitle, Nothing, disableButton:=drDisableButton)
                Else
                    ShowMsgOnStatusBar(sMsg)
                End If

            Else

                If _bSuppressMessages Then
                    _sMessageHistory = _sMessageHistory & vbCrLf & sMsg
                    LogError(MethodBase.GetCurrentMethod.Name, sMsg)
                    Return Nothing
                End If

                Return ShowXtraMessageBox(sMsg, mbStyle, _AppTitle, Nothing, disableButton:=drDisableButton)

            End If

        Catch e As Exception
            If (_bWriteToLogFile = True) Then

                WriteToErrorLogFile(MethodBase.GetCurrentMethod.Name, e.Message)

            Else

                If Not _bSuppressMessages Then
                    ShowXtraMessageBox(MethodBase.GetCurrentMethod.Name & ": " & e.Message, MsgBoxStyle.Information)
                End If

            End If
        End Try
    End Function

    ''' <summary>
    ''' Description: When given a message name, this function will
    ''' return a MultiLingual function if a translation exists.
    ''' </summary>
    ''' <param name="sMsgName">The field name</param>
    ''' <param name="sVariableData">The variable string array</param>
    ''' <returns>Returns a string value if the field has been translated, otherwise it returns an empty string.</returns>
    Public Function GetMLMessage(ByVal sMsgName As String, ByVal ParamArray sVariableData() As String) As String Implements IHandler.GetMLMessage
        Dim i As Integer
        Dim dsTemp As DataSet
        Dim sSQL As String
        Dim sMsg As String = ""
        Try

            ' Both branches pick the translated description when a SysMessage_ML row is
            ' joined, and the default one otherwise. The message name is quoted through
            ' Str2SQL, while the language ID is inserted directly.
            If _db.GetDatabaseType = "SQL Server" Then
                sSQL = "SELECT "
                sSQL &= " CASE WHEN M_ML.ID IS NULL THEN M.Description ELSE M_ML.Description END "
                sSQL &= " AS [Description] "
                sSQL &= " FROM "
                sSQL &= " [SysMessage] AS [M] LEFT JOIN [SysMessage_ML] AS [M_ML] "
                ' In this form the language test is part of the join, so a message with no
                ' translation for the current language still returns its default description.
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

            ' The result is read from the first row of the table named Table, the name a
            ' DataSet gives an unnamed first result. If there is no row, sMsg stays empty.
            dsTemp = _db.GetDataSet(sSQL)

            If Not dsTemp Is Nothing Then
                If dsTemp.Tables.Count > 0 Then
                    If dsTemp.Tables("Table").Rows.Count > 0 Then
                        Dim rwTmp As DataRow
                        rwTmp = dsTemp.Tables("Table").Rows(0)
                        sMsg = rwTmp("Description").ToString()
                        rwTmp = Nothing
                    End If
                Else
                    ' A DataSet with no tables is treated as a failed query, and the
                    ' database's last exception is reported.
                    Err_Handler("GetMLMessage", _db.GetErrorException)
                End If
            End If

            'replace variables
            For i = 0 To sVariableData.Length - 1
                ' Replacement runs even when nothing was found, so an empty result stays
                ' empty.
                sMsg = sMsg.Replace("%V" & (i + 1) & "%", sVariableData(i))
            Next

            dsTemp = Nothing
        Catch e As Exception
            ' Any exception, such as one from a missing database or language object, is
            ' reported, and an empty string is returned.
            Err_Handler(MethodBase.GetCurrentMethod.Name, e)
        End Try
        Return sMsg
    End Function

    ''' <summary>
    ''' Function that takes the information in the strFieldName,
    ''' defaultTable and MLTable parameters and issues the 
    ''' DOCL (Different Ouput Corresponding to Language) snippets 
    ''' for a SQLSelect statement that will choose the values
    ''' from the MultiLingual table or aliased table (there 
    ''' should be no language RECORDS in the default table than
    ''' are to be shown)
    ''' </summary>
    ''' <param name="strFieldName">
    ''' string field name. The field 
    ''' being output, for ex. FUL.Description. This parameter 
    ''' is documenting the column holding the original (default 
    ''' language value).  Two fields in two tables have the same 
    ''' names.  One holds default language information, the other 
    ''' holds multiLingual translations
    ''' </param>
    ''' <param name="strDefaultTable">
    ''' string table name. Table that 
    ''' holds the original (default language value).  Might be 
    ''' an alias.
    ''' </param>
    ''' <param name="strMLTable">
    '''string table name.  Table that holds the MultiLingual translations of the values
    ''' </param>
    ''' <param name="strFieldAlias">
    ''' This is an optional parameter.  Use it when the translated 
    ''' Field name should be something other than the underlying database
    ''' field name. Lately, this has included the use of the table 
    ''' name to insure the field name is unique on a select with multiple
    ''' tables selected
    ''' </param>
    Public Function GenerateMLFieldStatement(ByVal strFieldName As String,
                                             ByVal strDefaultTable As String,
                                             ByVal strMLTable As String,
                                             Optional ByVal strFieldAlias As String = "") As String _
                                             Implements IHandler.GenerateMLFieldStatement
        Dim strReturnVal As String
        Dim sIIFStatement As String = ""
        Dim sThenPortion As String = ""
        Dim sElsePortion As String = ""
        Dim sTrailingPortion As String = ""
        Dim sAlias As String

        Dim sFieldSQL As String

        Try

            ' With no database there is no snippet at all; callers get an empty string.
            If _db Is Nothing Then Return ""

            ' The preference is read once per handler and then cached.
            If _iLanguageComboShown = -1 Then CheckLanguageComboShown()

            If strFieldAlias.Length > 0 Then
                sAlias = strFieldAlias
            Else
                ' Without an alias, the output column keeps the field name.
                sAlias = strFieldName
            End If

            If _iLanguageComboShown = ICS.Enums.YesNoType.No Then
                ' Without the language combo only one language is in use, so the translated
                ' column is skipped and the default column is returned as is, for example
                ' [FUL].[Description] AS Description with a trailing comma and line break.
                strReturnVal = "[" & strDefaultTable & "].[" & strFieldName & "] AS " & sAlias & ", " & vbCrLf
                Return strReturnVal
            End If

            ' The four pieces let one template produce either an Access IIF or a SQL Server
            ' CASE. Any other database type leaves them empty.
            Select Case _db.GetDatabaseType()
                Case "Access"
                    sIIFStatement = "IIF("
                    sThenPortion = ","
                    sElsePortion = ","
                    sTrailingPortion = ")"
                Case "SQL Server"
                    sIIFStatement = "CASE WHEN"
                    sThenPortion = " THEN "
                    sElsePortion = " ELSE "
                    sTrailingPortion = "END"
            End Select

            ' For Description, FUL and FUL_ML on SQL Server, this builds CASE WHEN [FUL_ML].ID
            ' IS NULL THEN [FUL].[Description] ELSE [FUL_ML].[Description] END AS
            ' [Description], so rows without a joined translation show the default value. The
            ' caller must LEFT JOIN strMLTable for the ID test to mean that.
            sFieldSQL = " " & sIIFStatement & " [" & strMLTable & "].ID IS NULL " & sThenPortion & vbCrLf
            sFieldSQL &= "   [" & strDefaultTable & "].[" & strFieldName & "] " & vbCrLf
            sFieldSQL &= " " & sElsePortion & vbCrLf
            sFieldSQL &= "   [" & strMLTable & "].[" & strFieldName & "] " & vbCrLf
            ' Every snippet ends with a comma and line break, so callers place it before
            ' another column rather than last in the select list.
            sFieldSQL &= " " & sTrailingPortion & " AS [" & sAlias & "], " & vbCrLf

            strReturnVal = sFieldSQL

        Catch e As Exception
            ' On failure the error is reported and an empty string is returned, so the
            ' caller's SQL gets no column from this call.
            Err_Handler(MethodBase.GetCurrentMethod.Name, e)
            strReturnVal = ""
        End Try

        Return strReturnVal

    End Function

    ''' <summary>
    ''' Reads from the system preferences whether the language combo is shown.
    ''' </summary>
    Private Sub CheckLanguageComboShown()
        Try

            Dim bShowCombo As Boolean = False
            Dim sSQL As String
            Dim dsCheckCombo As DataSet

            ' Reads FlagField1 of the LANGCOMBO row in the SYS_PREFERENCES group of the Param
            ' table.
            sSQL = "SELECT FlagField1 FROM Param "
            sSQL &= "WHERE Param = 'SYS_PREFERENCES' "
            sSQL &= "AND Code = 'LANGCOMBO' "

            dsCheckCombo = _db.GetDataSet(sSQL)

            ' DatasetIsEmpty gives three outcomes: an error is reported, an empty result
            ' leaves the flag off, and only a returned row is compared with YesNoType.Yes.
            Select Case _db.DatasetIsEmpty(dsCheckCombo)
                Case ICS.Enums.TrueFalseErrorType.ErrorHasOccurred
                    Err_Handler(MethodBase.GetCurrentMethod.Name, _db.GetErrorException)
                Case ICS.Enums.TrueFalseErrorType.False
                    bShowCombo = (dsCheckCombo.Tables(0).Rows(0)("FlagField1") = ICS.Enums.YesNoType.Yes)
            End Select

            ' The error and empty cases are both cached as No, so they are not retried. Only
            ' an exception before this point leaves the cache at -1 for another attempt.
            If bShowCombo Then
                _iLanguageComboShown = ICS.Enums.YesNoType.Yes
            Else
                _iLanguageComboShown = ICS.Enums.YesNoType.No
            End If

        Catch e As Exception
            Err_Handler(MethodBase.GetCurrentMethod.Name, e)
        End Try
    End Sub

    Private Sub WriteToErrorLogFile(ByVal sSource As String, ByVal sMessage As String)
        ' Exceptions are swallowed, so this method never throws; it is the last step in many
        ' Catch blocks of the class.
        Try

            If _sApplicationVersion <> "" Then
                sMessage = "Version " & _sApplicationVersion & vbCrLf & sMessage
            End If

            ' The user ID is added as extra text only after a user has been set. Before
            ' sign-on the extra field is empty.
            If _UserID > 0 Then
                _LogProcessor.WriteSystemLog(LogSystem.Mod_Global.eLogType.GeneralMessage,
                                             sSource,
                                             sMessage,
                                             "UserID:" & _UserID)
            Else
                _LogProcessor.WriteSystemLog(LogSystem.Mod_Global.eLogType.GeneralMessage,
                                             sSource,
                                             sMessage,
                                             "")
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Function IsReleaseDatabase() As Boolean Implements IHandler.IsReleaseDatabase
        Try
            Dim sSQL As String
            Dim ds As DataSet

            sSQL = " SELECT"
            ' isnull turns a missing flag into 0, so a null column reads as not a release
            ' database.
            sSQL += " isnull(IsReleaseDatabase, 0)"
            sSQL += " FROM SystemInfo"

            ds = _db.GetDataSet(sSQL)
            If _db.DatasetIsEmpty(ds) = ICS.Enums.TrueFalseErrorType.False Then
                ' The first column of the first row is converted to Boolean on return; if
                ' SystemInfo has several rows, only the first counts.
                Return ds.Tables(0).Rows(0)(0)
            End If
            ' An empty or failed query returns False.
            Return False
        Catch ex As Exception
            ' After reporting, the function ends without a Return, so it also yields False.
            Err_Handler(MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

#Region "Status Bar Handlers"

    ''' <summary>
    ''' This sub will build a DevExpress message box to be used 
    ''' for all the program messages.  The sub can be adjusted 
    ''' to handle more message options by adding more choices 
    ''' to the MSGBoxStyle combination
    ''' </summary>
    Public Function ShowXtraMessageBox(prompt As String,
                                       Optional mbStyle As MsgBoxStyle = MsgBoxStyle.Information,
                                       Optional title As String = Nothing,
                                       Optional autoCloseDelayInMilliseconds As Integer = 0,
                                       Optional isDoNotShow As Boolean = False,
                                       Optional buttonAlignment As HorzAlignment = Nothing,
                                       Optional disableButton As DialogResult = Nothing) As MsgBoxResult

        ' The VB MsgBoxStyle value is split into the three WinForms pieces the DevExpress box
        ' uses: buttons, icon and default button.
        Dim msgBoxButtons As MessageBoxButtons = TranslateMsgBoxStyleToXtraMessageBoxButtons(mbStyle)
        Dim msgBoxIcon As MessageBoxIcon = TranslateMsgBoxStyleToXtraMessageBoxIcon(mbStyle)
        Dim msgBoxDefaultButton As MessageBoxDefaultButton = TranslateMsgBoxStyleToXtraMessageBoxDefaultButton(mbStyle)

        ' HTML text is allowed, so tags in the prompt are rendered as formatting rather than
        ' shown as text.
        Dim args As New XtraMessageBoxArgs With {.AllowHtmlText = DefaultBoolean.True}
        args.Text = prompt
        ' A Nothing title, as passed from the Catch paths, leaves the caption unset here.
        args.Caption = title
        args.Buttons = XtraMessageBox.MessageBoxButtonsToDialogResults(msgBoxButtons)
        args.DoNotShowAgainCheckBoxVisible = isDoNotShow
        args.ButtonAlignment = buttonAlignment

        With args
            ' A positive delay closes the box on its own and shows the countdown on the
            ' default button; 0 keeps the box open until it is clicked.
            If autoCloseDelayInMilliseconds > 0 Then
                .AutoCloseOptions = New AutoCloseOptions With {.Delay = autoCloseDelayInMilliseconds, .ShowTimerOnDefaultButton = True}
            End If

            .ImageOptions.MessageBoxIcon = msgBoxIcon
            .DefaultButtonIndex = XtraMessageBox.MessageBoxDefaultButtonToInt(msgBoxDefaultButton)
            ' The Showing event runs after the buttons exist, so the button tied to
            ' disableButton can be found and disabled. With YesNo and DialogResult.No, only
            ' Yes can be clicked.
            AddHandler .Showing,
            Sub(sender As Object, e As XtraMessageShowingArgs)
                ' A disableButton of Nothing is DialogResult.None and leaves every button
                ' enabled.
                If disableButton = DialogResult.None Then Return
                Dim sm As SimpleButton = e.Buttons(disableButton)
                If sm IsNot Nothing Then
                    sm.Enabled = False
                End If
            End Sub
        End With

        ' Show blocks until the box closes. The WinForms result is then mapped back to a
        ' MsgBoxResult for VB-style callers.
        Dim dlgResult As DialogResult = XtraMessageBox.Show(args)
        Return TranslateDialogResultToMsgBoxResult(dlgResult)
    End Function

    Private Function TranslateMsgBoxStyleToXtraMessageBoxButtons(ByVal mbStyle As MsgBoxStyle) As MessageBoxButtons
        ' The button values of MsgBoxStyle are codes, not separate bits, so HasFlag matches
        ' overlaps and the order matters. YesNoCancel (3) also contains OkCancel (1) and
        ' AbortRetryIgnore (2), and RetryCancel (5) contains OkCancel and YesNo (4). For
        ' YesNo, 4 fails the tests for 3, 5, 1 and 2 and matches only 4.
        If mbStyle.HasFlag(MsgBoxStyle.YesNoCancel) Then
            Return MessageBoxButtons.YesNoCancel
        ElseIf mbStyle.HasFlag(MsgBoxStyle.RetryCancel) Then
            Return MessageBoxButtons.RetryCancel
        ElseIf mbStyle.HasFlag(MsgBoxStyle.OkCancel) Then
            Return MessageBoxButtons.OKCancel
        ElseIf mbStyle.HasFlag(MsgBoxStyle.AbortRetryIgnore) Then
            Return MessageBoxButtons.AbortRetryIgnore
        ElseIf mbStyle.HasFlag(MsgBoxStyle.YesNo) Then
            Return MessageBoxButtons.YesNo
        End If
        ' OkOnly, which is 0, matches no test and gets a single OK button.
        Return MessageBoxButtons.OK
    End Function

    Private Function TranslateDialogResultToMsgBoxResult(ByVal drResult As DialogResult) As MsgBoxResult
        Select Case drResult
            Case DialogResult.OK
                Return MsgBoxResult.Ok
            Case DialogResult.Cancel
                Return MsgBoxResult.Cancel
            Case DialogResult.Abort
                Return MsgBoxResult.Abort
            Case DialogResult.Retry
                Return MsgBoxResult.Retry
            Case DialogResult.Ignore
                Return MsgBoxResult.Ignore
            Case DialogResult.Yes
                Return MsgBoxResult.Yes
            Case DialogResult.No
                Return MsgBoxResult.No
            ' None and any other result are reported as Ok.
            Case Else
                Return MsgBoxResult.Ok
        End Select
    End Function

    Private Function TranslateMsgBoxStyleToXtraMessageBoxIcon(ByVal mbStyle As MsgBoxStyle) As MessageBoxIcon
        ' Exclamation (48) shares bits with Critical (16) and Question (32), so it is tested
        ' first. Critical on its own fails the 48 test and matches 16.
        If mbStyle.HasFlag(MsgBoxStyle.Exclamation) Then
            Return MessageBoxIcon.Exclamation
        ElseIf mbStyle.HasFlag(MsgBoxStyle.Critical) Then
            Return MessageBoxIcon.Error
        ElseIf mbStyle.HasFlag(MsgBoxStyle.Question) Then
            Return MessageBoxIcon.Question
        ElseIf mbStyle.HasFlag(MsgBoxStyle.Information) Then
            Return MessageBoxIcon.Information
        End If
        ' A style with no icon bits, such as plain YesNo, shows no icon.
        Return MessageBoxIcon.None
    End Function

    Private Function TranslateMsgBoxStyleToXtraMessageBoxDefaultButton(ByVal mbStyle As MsgBoxStyle) As MessageBoxDefaultButton
        ' DefaultButton2 and DefaultButton3 are separate bits; with neither set, the first
        ' button is the default.
        If mbStyle.HasFlag(MsgBoxStyle.DefaultButton2) Then
            Return MessageBoxDefaultButton.Button2
        ElseIf mbStyle.HasFlag(MsgBoxStyle.DefaultButton3) Then
            Return MessageBoxDefaultButton.Button3
        End If
        Return MessageBoxDefaultButton.Button1
    End Function

#End Region

    ''' <summary>
    ''' this sub will take any message and load it onto the screen using a
    ''' message holder on the main form.
    ''' </summary>
    Public Sub ShowMsgOnStatusBar(ByVal sMsg As String) Implements IHandler.ShowMsgOnStatusBar
        Try
            ' Without a status-bar holder, the message is neither shown nor added to the
            ' history.
            If MessageHolderDevExpress Is Nothing Then Exit Sub

            With MessageHolderDevExpress
                ' HTML formatting in the message is rendered in the caption.
                .AllowHtmlText = DefaultBoolean.True
                .Caption = sMsg
            End With

            ' Turning the timer off and on around the update restarts its countdown, so the
            ' caption stays for a full interval after the latest message.
            tmrCleaner.Enabled = False
            ' Each entry is the current local time, a colon and the message.
            _MessageHistory(iHistoryPos) = Now & " : " & sMsg
            iHistoryPos += 1

            ' Called after the increment but before the wrap; ShowMsgOnHistoryHolder relies on
            ' this order to list the newest entry last.
            ShowMsgOnHistoryHolder(sMsg)
            tmrCleaner.Enabled = True

            'cycle through the history from 1 thru 20
            If iHistoryPos > UBound(_MessageHistory) Then iHistoryPos = 1
        Catch e As Exception
            Err_Handler(MethodBase.GetCurrentMethod.Name, e)
        End Try
    End Sub

    Private Sub ShowMsgOnHistoryHolder(ByVal sMsg As String)
        Try
            If (_MsgHistoryHolder IsNot Nothing) Or
                (_MsgHistoryHolderDevExpress IsNot Nothing) Then

                Dim sMsgHistory As String = ""
                Dim iRecPos As Integer

                ' Walks all 20 ring slots from oldest to newest. Right after slot 1 is
                ' written, iHistoryPos is 2 and iRec runs from 1 to 20, so iRec Mod 20 + 1
                ' gives slots 2, 3 and on to 20, then slot 1, the newest. Right after slot 20
                ' is written, iHistoryPos is 21 and the slots come out 1 to 20.
                For iRec As Integer = iHistoryPos - 1 To iHistoryPos + UBound(_MessageHistory) - 2
                    iRecPos = iRec Mod UBound(_MessageHistory) + 1
                    ' Empty and blank slots are skipped, so a young history shows only the
                    ' messages written so far.
                    If _MessageHistory(iRecPos) IsNot Nothing Then
                        If _MessageHistory(iRecPos).Trim <> "" Then
                            sMsgHistory = sMsgHistory & _MessageHistory(iRecPos) & vbCrLf
                        End If
                    End If
                Next

                ' When both holders are set, only the DevExpress memo is filled.
                If _MsgHistoryHolderDevExpress Is Nothing Then
                    If _MsgHistoryHolder IsNot Nothing Then
                        With _MsgHistoryHolder
                            .Text = sMsgHistory
                            ' Placing the caret at the end and scrolling to it keeps the
                            ' newest line in view.
                            .SelectionStart = .Text.Length
                            .SelectionLength = 1
                            .ScrollToCaret()
                        End With
                    End If
                Else
                    With _MsgHistoryHolderDevExpress
                        .Text = sMsgHistory
                        .SelectionStart = .Text.Length
                        .SelectionLength = 1
                        .ScrollToCaret()
                    End With
                End If
            End If
        Catch e As Exception
            Err_Handler(MethodBase.GetCurrentMethod.Name, e)
        End Try
    End Sub

    ''' <summary>
    ''' sub that will empty the messageholder on the bottom of the Main
    ''' frame/ interface, thus cleaning the statusbar
    ''' </summary>
    Private Sub CleanStatusBar()
        Try
            ' Only the caption is cleared; the history array and the history textbox keep
            ' their entries.
            If _MessageHolderDevExpress IsNot Nothing Then _MessageHolderDevExpress.Caption = ""
        Catch e As Exception
            Err_Handler(MethodBase.GetCurrentMethod.Name, e)
        End Try
    End Sub

End Class
