Imports ICS.Interfaces
Imports System.Windows.Forms
Imports Multilingual
Imports LogSystem

Imports DevExpress.XtraEditors
Imports DevExpress.XtraBars
Imports ICS_DX_Controls

Public Interface IHandler


    ''' <summary>
    ''' Gathers the shared services in one object that callers pass around: server, database, form
    ''' lookup, security, language and logging.
    ''' </summary>
    Property ServerInterface() As SystemLibraryInterface
    Property DatabaseObject() As IDatabaseInterface
    Property ApplicationObject() As iGetForm
    
    Property SessionName() As String

    Property UserID() As Integer
    Property UserName() As String
    ReadOnly Property LogProcessor() As Processor

    Property SecurityObject() As ISecurityInterface

    Property SuppressMessages() As Boolean
    Property StoreMessageInHistory() As Boolean

    ''' <summary>
    ''' Message history can go to a plain TextBox or to a DevExpress memo box, and status text can
    ''' go to a DevExpress bar item.
    ''' </summary>
    Property MsgHistoryHolder() As TextBox
    Property MessageHolderDevExpress() As BarStaticItem
    Property MsgHistoryHolderDevExpress() As ICS_DX_Memobox
    ''' <summary>
    ''' MessageHistory is read and written as an array. GetMessageHistory is read-only and returns a
    ''' single string.
    ''' </summary>
    Property MessageHistory() As String()
    ReadOnly Property GetMessageHistory() As String

    Property Language() As ILanguage
    Property MultiLingualObject() As IProcessor

    Property TestingMode() As Boolean
    Property _sApplicationVersion() As String

    ''' <summary>
    ''' The exception overload takes the exception ByRef and the other takes plain text. Both
    ''' default to a Critical message box style.
    ''' </summary>
    Sub Err_Handler(sSource As String, ByRef excErr As Exception, Optional mbStyle As MsgBoxStyle = MsgBoxStyle.Critical)
    Sub Err_Handler(sSource As String, sMessage As String, Optional mbStyle As MsgBoxStyle = MsgBoxStyle.Critical)
    Sub ShowMsgOnStatusBar(sMsg As String)
    Function GenerateMLFieldStatement(strFieldName As String, strDefaultTable As String, strMLTable As String, Optional strFieldAlias As String = "") As String
    ''' <summary>
    ''' ParamArray lets callers pass any number of strings, or none, for the message named by
    ''' sMsgName.
    ''' </summary>
    Function GetMLMessage(sMsgName As String, ParamArray sVariableData() As String) As String
    Function IsReleaseDatabase() As Boolean
    Function LogError(sSource As String, strError As String) As Boolean

    Function MLMsg_Handler(sMsgName As String, mbStyle As MsgBoxStyle, ParamArray sVariableData() As String) As MsgBoxResult
    ''' <summary>
    ''' This variant adds a DialogResult so one button can be named for disabling.
    ''' </summary>
    Function MLMsg_Handler_Extra(sMsgName As String, mbStyle As MsgBoxStyle, drDisableButton As DialogResult, ParamArray sVariableData() As String) As MsgBoxResult
    ''' <summary>
    ''' drDisableButton defaults to Nothing, which for the DialogResult enum means
    ''' DialogResult.None.
    ''' </summary>
    Function Msg_Handler(sMsg As String, Optional mbStyle As MsgBoxStyle = MsgBoxStyle.Information, Optional drDisableButton As DialogResult = Nothing) As MsgBoxResult

End Interface
