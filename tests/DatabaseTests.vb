' Integration tests that drive a Handler against the server started by SqlServerFixture, then read
' the rows it left using the fixture's Query, which goes straight to the database file. One
' fixture is shared by every test in the class, while xUnit builds a new instance, and so a new
' Handler, for each test. Rows from earlier tests therefore remain, so tests filter by distinct
' sources, delete the rows they rely on, or use distinct message IDs.
Imports Xunit

Public Class DatabaseTests
    Implements IClassFixture(Of SqlServerFixture)

    Private ReadOnly _server As SqlServerFixture
    Private ReadOnly _hdl As Handler

    Public Sub New(server As SqlServerFixture)
        _server = server
        _hdl = NewHandler(server.ConnectionString)
    End Sub

    ''' <summary>
    ''' Suppressed messages keep boxes from blocking the run. Version 1.2.3, UserID 7 and language 2
    ''' are the values the ErrorLog and translation tests expect back.
    ''' </summary>
    Private Shared Function NewHandler(sConnectionString As String) As Handler
        NewHandler = New Handler("Test", False, sApplicationVersion:="1.2.3")
        NewHandler.SuppressMessages = True
        NewHandler.UserID = 7
        NewHandler.DatabaseObject = New ICS.SqlDatabase(sConnectionString)
        NewHandler.Language = New clsLanguage With {.CurrentLanguageID = 2}
    End Function

    ''' <summary>
    ''' Throwing and catching here gives Err_Handler a real stack trace. Only "SaveCustomer" is
    ''' passed, yet the stored source names the class and parameters, and the Data entries reappear
    ''' in the logged error text.
    ''' </summary>
    Private Sub SaveCustomer(id As Integer, name As String)
        Try
            Dim ex As New InvalidCastException("Customer " & name & " failed")
            ex.Data("SQL_Statement") = "SELECT 1"
            ex.Data("ExtraInfo") = "extra detail"
            Throw ex
        Catch ex As Exception
            _hdl.Err_Handler("SaveCustomer", ex)
        End Try
    End Sub

    <Fact>
    Public Sub ErrHandlerLogsAnErrorLogRow()
        SaveCustomer(1, "Bob")
        ' The LIKE prefix matches the expanded source, which is stored as class, method and
        ' parameter names followed by a trailing space.
        Dim rows = _server.Query("SELECT * FROM ErrorLog WHERE Source LIKE 'DatabaseTests.SaveCustomer%'")
        Assert.Equal(1, rows.Rows.Count)
        Assert.Equal("DatabaseTests.SaveCustomer(id,name) ", rows.Rows(0)("Source"))
        Assert.Equal(7L, CLng(rows.Rows(0)("UserID")))
        Dim sError As String = CStr(rows.Rows(0)("Error"))
        Assert.StartsWith("Version 1.2.3" & vbCrLf & "System.InvalidCastException: Customer Bob failed", sError)
        Assert.Contains("SQL Statement was: SELECT 1", sError)
        Assert.Contains("extra detail", sError)
    End Sub

    <Fact>
    Public Sub LogErrorCutsTheSourceAndStoresQuotesLiterally()
        ' One quote plus 299 letters makes 300 characters, and only the first 250 are expected in
        ' Source. The error of more than 5000 characters is stored whole after the version line,
        ' quotes included.
        Dim sSource As String = "'" & New String("s"c, 299)
        Dim sError As String = "it's ""quoted""; DROP TABLE ErrorLog" & New String("e"c, 5000)
        Assert.True(_hdl.LogError(sSource, sError))
        Dim rows = _server.Query("SELECT Source, Error, LogWhen FROM ErrorLog WHERE Source LIKE '''s%'")
        Assert.Equal(sSource.Substring(0, 250), rows.Rows(0)("Source"))
        Assert.Equal("Version 1.2.3" & vbCrLf & sError, rows.Rows(0)("Error"))
        Assert.InRange(CDate(rows.Rows(0)("LogWhen")), Now.AddMinutes(-1), Now.AddMinutes(1))
    End Sub

    ''' <summary>
    ''' Values are pasted into the SQL text, so they must not contain single quotes. IDs must differ
    ''' between tests because the database is shared.
    ''' </summary>
    Private Sub AddMessage(iID As Integer, sName As String, sDefault As String, iLanguageID As Integer, sTranslated As String)
        _server.Query("INSERT INTO SysMessage (ID, Name, Description) VALUES (" & iID & ", '" & sName & "', '" & sDefault & "');" &
                      "INSERT INTO SysMessage_ML (SysMessageID, LanguageID, Description) VALUES (" & iID & ", " & iLanguageID & ", '" & sTranslated & "')")
    End Sub

    <Fact>
    Public Sub MLMsgHandlerRecordsTheTranslatedText()
        ' The expected result "Gespeichert: 5 Zeilen & fertig" checks three rules: a single & is
        ' dropped, && becomes one &, and %V1% takes the first argument.
        AddMessage(1, "SAVED", "Saved %V1% rows", 2, "&Gespeichert: %V1% Zeilen && fertig")
        _hdl.MLMsg_Handler("SAVED", MsgBoxStyle.Information, "5")
        Assert.Equal(vbCrLf & "Gespeichert: 5 Zeilen & fertig", _hdl.GetMessageHistory)
    End Sub

    <Fact>
    Public Sub GetMLMessageFallsBackToTheDefaultText()
        ' Only language 3 has a translation, so language 2 falls back to SysMessage's default
        ' text. The same lookups are then repeated through the Access SQL path.
        AddMessage(2, "DELETED", "Deleted %V1%", 3, "Geloescht %V1%")
        Assert.Equal("Deleted 4", _hdl.GetMLMessage("DELETED", "4"))
        _hdl.Language.CurrentLanguageID = 3
        Assert.Equal("Geloescht 4", _hdl.GetMLMessage("DELETED", "4"))
        _hdl.DatabaseObject = New AccessDatabase(_server.ConnectionString)
        Assert.Equal("Geloescht 4", _hdl.GetMLMessage("DELETED", "4"))
        _hdl.Language.CurrentLanguageID = 2
        Assert.Equal("Deleted 4", _hdl.GetMLMessage("DELETED", "4"))
    End Sub

    ''' <summary>
    ''' The same connector, reporting itself as an Access database, so that the Handler writes its Access SQL.
    ''' </summary>
    Private Class AccessDatabase
        Inherits ICS.SqlDatabase
        Implements ICS.Interfaces.IDatabaseInterface

        Public Sub New(sConnectionString As String)
            MyBase.New(sConnectionString)
        End Sub

        ''' <summary>
        ''' Shadows hides the base method only for calls made through this class. The Implements
        ''' clause re-maps the interface member to this method, so a Handler calling through
        ''' IDatabaseInterface gets "Access".
        ''' </summary>
        Public Shadows Function GetDatabaseType() As String Implements ICS.Interfaces.IDatabaseInterface.GetDatabaseType
            Return "Access"
        End Function
    End Class

    <Fact>
    Public Sub GenerateMLFieldStatementFollowsLangComboReadOnce()
        _server.Query("DELETE FROM Param; INSERT INTO Param (Param, Code, FlagField1) VALUES ('SYS_PREFERENCES', 'LANGCOMBO', 1)")
        Assert.Equal(" CASE WHEN [FUL_ML].ID IS NULL  THEN " & vbCrLf & "   [FUL].[Description] " & vbCrLf & "  ELSE " & vbCrLf &
                     "   [FUL_ML].[Description] " & vbCrLf & " END AS [Description], " & vbCrLf,
                     _hdl.GenerateMLFieldStatement("Description", "FUL", "FUL_ML"))
        ' Turning the flag off leaves this Handler's output unchanged, so the flag is read once
        ' per Handler. Only a new Handler returns the plain column with the given alias.
        _server.Query("UPDATE Param SET FlagField1 = 0")
        Assert.StartsWith(" CASE WHEN", _hdl.GenerateMLFieldStatement("Description", "FUL", "FUL_ML"))
        Assert.Equal("[FUL].[Description] AS Descr, " & vbCrLf,
                     NewHandler(_server.ConnectionString).GenerateMLFieldStatement("Description", "FUL", "FUL_ML", "Descr"))
    End Sub

    <Fact>
    Public Sub IsReleaseDatabaseReadsSystemInfo()
        _server.Query("DELETE FROM SystemInfo; INSERT INTO SystemInfo VALUES (1)")
        Assert.True(_hdl.IsReleaseDatabase())
        _server.Query("UPDATE SystemInfo SET IsReleaseDatabase = NULL")
        Assert.False(_hdl.IsReleaseDatabase())
    End Sub

    <Fact>
    Public Sub PlainErrorIsLoggedToErrorLog()
        _hdl.Err_Handler("Import", "File missing")
        Dim rows = _server.Query("SELECT Error FROM ErrorLog WHERE Source = 'Import'")
        Assert.Equal("Version 1.2.3" & vbCrLf & "File missing", Assert.Single(rows.Rows.Cast(Of DataRow)).Item(0))
    End Sub

    <Fact>
    Public Sub FailingQuery_IsReportedWithTheServersError()
        ' Hiding the table makes GetMLMessage's query fail on the server. The Finally restores it
        ' so later tests that share the database still find it.
        _server.Query("ALTER TABLE SysMessage_ML RENAME TO SysMessage_ML_Away")
        Try
            Assert.Equal("", _hdl.GetMLMessage("SAVED"))
        Finally
            _server.Query("ALTER TABLE SysMessage_ML_Away RENAME TO SysMessage_ML")
        End Try
        ' The call returns an empty string, the failure stays on the database object as its last
        ' exception, and the server's own text lands in the history.
        Assert.IsType(Of Microsoft.Data.SqlClient.SqlException)(_hdl.DatabaseObject.GetErrorException)
        Assert.Contains("no such table: SysMessage_ML", _hdl.GetMessageHistory)
    End Sub

    <Fact>
    Public Sub SuppressedQuestionIsLoggedNotShown()
        ' With messages suppressed, the question opens no box, returns the default MsgBoxResult
        ' and is logged under the source Msg_Handler.
        Assert.Equal(CType(Nothing, MsgBoxResult), _hdl.Msg_Handler("Delete all?", MsgBoxStyle.YesNo))
        Dim rows = _server.Query("SELECT Error FROM ErrorLog WHERE Source = 'Msg_Handler'")
        Assert.Equal("Version 1.2.3" & vbCrLf & "Delete all?", Assert.Single(rows.Rows.Cast(Of DataRow)).Item(0))
    End Sub

    <Fact>
    Public Sub StoppedServer_LogErrorFailsAndErrHandlerStillRecords()
        ' Nothing listens on a port from FreePort, and the two-second timeout keeps the failing
        ' connection short.
        Dim hdl As Handler = NewHandler("Server=127.0.0.1," & SqlServerFixture.FreePort() & ";Encrypt=False;Connect Timeout=2;Pooling=False")
        Assert.False(hdl.LogError("Source", "text"))
        ' The exception is never thrown, so the history shows line -1. The text still reaches the
        ' history even though the database write fails.
        hdl.Err_Handler("Source", New Exception("lost"))
        Assert.Equal(vbCrLf & "lost (Line: -1)", hdl.GetMessageHistory)
    End Sub

End Class
