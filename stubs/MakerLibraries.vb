' Stand-in for the maker's other libraries that the library is built against (ICS.Interfaces, ICS.Enums,
' ICS_DX_Controls, Multilingual, LogSystem, LANTAVIA_DX_TreeList, LANTAVIA.Enums): only the types and
' members that the library's files use.
Imports System.IO
Imports System.Windows.Forms

Namespace ICS.Interfaces

    ''' <summary>
    ''' The database object a calling program hands to Handler.DatabaseObject.
    ''' </summary>
    Public Interface IDatabaseInterface
        Function GetNewConnection() As Microsoft.Data.SqlClient.SqlConnection
        Function GetDataSet(sSQL As String) As DataSet
        Function GetDatabaseType() As String
        Function Str2SQL(sValue As String) As String
        Function DatasetIsEmpty(ds As DataSet) As ICS.Enums.TrueFalseErrorType
        Function GetErrorException() As Exception
    End Interface

    Public Interface SystemLibraryInterface
    End Interface

End Namespace

Namespace ICS.Enums

    Public Enum YesNoType
        No = 0
        Yes = 1
    End Enum

    Public Enum TrueFalseErrorType
        [False]
        [True]
        ErrorHasOccurred
    End Enum

End Namespace

Namespace ICS_DX_Controls

    ''' <summary>
    ''' A multiline text box for the message history.
    ''' </summary>
    Public Class ICS_DX_Memobox
        Inherits TextBox

        Public Sub New()
            Multiline = True
            ScrollBars = ScrollBars.Vertical
        End Sub
    End Class

End Namespace

Namespace Multilingual

    Public Interface IProcessor
    End Interface

End Namespace

Namespace LogSystem

    Public Module Mod_Global
        Public Enum eLogType
            GeneralMessage
        End Enum
    End Module

    ''' <summary>
    ''' Appends one dated entry a call to its log file.
    ''' </summary>
    Public Class Processor
        Private ReadOnly _sFileName As String

        Public Sub New(sFileName As String)
            _sFileName = sFileName
        End Sub

        Public Sub WriteSystemLog(eType As eLogType, sSource As String, sMessage As String, sExtra As String)
            File.AppendAllText(_sFileName, Now.ToString("yyyy-MM-dd HH:mm:ss") & " [" & eType.ToString & "] " &
                               sSource & vbCrLf & sMessage & vbCrLf & If(sExtra <> "", sExtra & vbCrLf, "") & vbCrLf)
        End Sub
    End Class

End Namespace

''' <summary>
''' A class in the global namespace, so that both "Imports LANTAVIA_DX_TreeList" (which brings in its
''' node type) and the type name LANTAVIA_DX_TreeList resolve.
''' </summary>
Public Class LANTAVIA_DX_TreeList

    Public Class LANTAVIA_DX_TreeListNode
    End Class

End Class

Namespace LANTAVIA.Enums

    Public Enum enumLANTAVIAMenuItemType
        None
    End Enum

    Public Enum enumFunctionType
        None
    End Enum

End Namespace
