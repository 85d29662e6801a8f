' Stand-in for the maker's database connector: the IDatabaseInterface object that a calling program hands
' to Handler.DatabaseObject, over Microsoft.Data.SqlClient.
Imports Microsoft.Data.SqlClient
Imports ICS.Enums

Namespace ICS

    Public Class SqlDatabase
        Implements ICS.Interfaces.IDatabaseInterface

        Private ReadOnly _sConnectionString As String
        Private _exError As Exception

        Public Sub New(sConnectionString As String)
            _sConnectionString = sConnectionString
        End Sub

        Public Function GetNewConnection() As SqlConnection Implements ICS.Interfaces.IDatabaseInterface.GetNewConnection
            Return New SqlConnection(_sConnectionString)
        End Function

        ''' <summary>
        ''' Fills a DataSet whose first table is named "Table". On failure the DataSet has no tables and
        ''' GetErrorException gives the reason.
        ''' </summary>
        Public Function GetDataSet(sSQL As String) As DataSet Implements ICS.Interfaces.IDatabaseInterface.GetDataSet
            Dim ds As New DataSet
            Try
                Using conn As SqlConnection = GetNewConnection(), da As New SqlDataAdapter(sSQL, conn)
                    da.Fill(ds)
                End Using
            Catch ex As Exception
                _exError = ex
                ds = New DataSet
            End Try
            Return ds
        End Function

        Public Function GetDatabaseType() As String Implements ICS.Interfaces.IDatabaseInterface.GetDatabaseType
            Return "SQL Server"
        End Function

        Public Function Str2SQL(sValue As String) As String Implements ICS.Interfaces.IDatabaseInterface.Str2SQL
            Return "'" & Replace(sValue, "'", "''") & "'"
        End Function

        Public Function DatasetIsEmpty(ds As DataSet) As TrueFalseErrorType Implements ICS.Interfaces.IDatabaseInterface.DatasetIsEmpty
            If ds Is Nothing OrElse ds.Tables.Count = 0 Then Return TrueFalseErrorType.ErrorHasOccurred
            If ds.Tables(0).Rows.Count = 0 Then Return TrueFalseErrorType.True
            Return TrueFalseErrorType.False
        End Function

        Public Function GetErrorException() As Exception Implements ICS.Interfaces.IDatabaseInterface.GetErrorException
            Return _exError
        End Function

    End Class

End Namespace
