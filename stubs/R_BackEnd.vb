' Stand-in for the framework's R_BackEnd assembly: only the members this module calls. R_Db runs on
' PostgreSQL through Npgsql and rewrites the few T-SQL forms that the module's SQL text uses.
Imports System.Data.Common
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Npgsql
Imports R_Common

Namespace R_BackEnd

    <Serializable()>
    Public Class R_DTOBase
    End Class

    Public MustInherit Class R_BusinessObject(Of T)

        Protected MustOverride Function R_Display(poEntity As T) As T
        Protected MustOverride Sub R_Saving(poNewEntity As T, poCRUDMode As eCRUDMode)
        Protected MustOverride Sub R_Deleting(poEntity As T)

        Public Function R_GetRecord(poEntity As T) As T
            Return R_Display(poEntity)
        End Function

        Public Sub R_SaveEntity(poNewEntity As T, poCRUDMode As eCRUDMode)
            R_Saving(poNewEntity, poCRUDMode)
        End Sub
    End Class

    Public Class R_LoggerBase
        Private ReadOnly lcName As String

        Public Sub New(poType As Type)
            lcName = poType.FullName
        End Sub

        Public Sub Debug(pcMessage As String)
            Console.Error.WriteLine("DEBUG " & lcName & ": " & pcMessage)
        End Sub

        Public Sub [Error](pcMessage As String)
            Console.Error.WriteLine("ERROR " & lcName & ": " & pcMessage)
        End Sub
    End Class

    Public Class R_Db

        Public Function GetConnection(pcConnectionName As String) As DbConnection
            Dim loConn As New NpgsqlConnection(Environment.GetEnvironmentVariable(
                If(String.IsNullOrEmpty(pcConnectionName), "R_DefaultConnectionString", pcConnectionName)))
            loConn.Open()
            Return loConn
        End Function

        Public Function GetCommand(pcConnectionName As String, piTimeout As Integer) As DbCommand
            Return New NpgsqlCommand() With {.CommandTimeout = piTimeout}
        End Function

        Public Function GetParameter(pcName As String) As DbParameter
            Return New NpgsqlParameter() With {.ParameterName = pcName}
        End Function

        Public Function SqlExecObjectQuery(Of TResult)(pcQuery As String, poConn As DbConnection, plClose As Boolean) As List(Of TResult)
            Dim loResult As New List(Of TResult)
            Dim loType As Type = GetType(TResult)
            Dim llScalar As Boolean = loType.IsValueType OrElse loType Is GetType(String)

            Try
                Using loCmd As New NpgsqlCommand(ToPostgres(pcQuery), CType(poConn, NpgsqlConnection)),
                      loReader As DbDataReader = loCmd.ExecuteReader()
                    While loReader.Read()
                        If llScalar Then
                            loResult.Add(CType(ToType(loReader.GetValue(0), loType), TResult))
                            Continue While
                        End If
                        Dim loRow As TResult = Activator.CreateInstance(Of TResult)()
                        For liColumn As Integer = 0 To loReader.FieldCount - 1
                            Dim loProperty As PropertyInfo = loType.GetProperty(loReader.GetName(liColumn),
                                BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                            If loProperty IsNot Nothing AndAlso Not loReader.IsDBNull(liColumn) Then
                                loProperty.SetValue(loRow, ToType(loReader.GetValue(liColumn), loProperty.PropertyType))
                            End If
                        Next
                        loResult.Add(loRow)
                    End While
                End Using
            Finally
                If plClose Then poConn.Close()
            End Try
            Return loResult
        End Function

        Public Function SqlExecNonQuery(pcQuery As String, poConn As DbConnection, plClose As Boolean, piTimeout As Integer) As Integer
            Using loCmd As New NpgsqlCommand() With {.CommandText = pcQuery, .CommandTimeout = piTimeout}
                Return SqlExecNonQuery(poConn, loCmd, plClose)
            End Using
        End Function

        Public Function SqlExecNonQuery(poConn As DbConnection, poCmd As DbCommand, plClose As Boolean) As Integer
            Try
                poCmd.Connection = poConn
                poCmd.CommandText = ToPostgres(poCmd.CommandText)
                Return poCmd.ExecuteNonQuery()
            Finally
                If plClose Then poConn.Close()
            End Try
        End Function

        Private Shared Function ToType(poValue As Object, poType As Type) As Object
            If poValue Is DBNull.Value Then Return Nothing
            Return Convert.ChangeType(poValue, If(Nullable.GetUnderlyingType(poType), poType))
        End Function

        ''' <summary>
        ''' Rewrites the T-SQL forms the module writes into PostgreSQL: DECLARE @X VARCHAR(n) = 'v'
        ''' (each later @X becomes 'v'::varchar(n), cut as SQL Server cuts it), EXEC, SELECT TOP n,
        ''' (NOLOCK), DELETE without FROM and GETDATE().
        ''' </summary>
        Private Shared Function ToPostgres(pcQuery As String) As String
            Dim loVariables As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim lcQuery As String = Regex.Replace(pcQuery, "DECLARE\s+@(\w+)\s+VARCHAR\((\d+)\)\s*=\s*('(?:[^']|'')*')\s*",
                Function(m)
                    loVariables(m.Groups(1).Value) = m.Groups(3).Value & "::varchar(" & m.Groups(2).Value & ")"
                    Return ""
                End Function, RegexOptions.IgnoreCase)
            ' Literals are matched too, so that a value holding @X is left as it is.
            lcQuery = Regex.Replace(lcQuery, "'(?:[^']|'')*'|@(\w+)",
                Function(m) If(m.Groups(1).Success AndAlso loVariables.ContainsKey(m.Groups(1).Value), loVariables(m.Groups(1).Value), m.Value))
            lcQuery = Regex.Replace(lcQuery, "^\s*EXEC\s+(\w+)\s*(.*?)\s*$", "SELECT * FROM $1($2)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            lcQuery = Regex.Replace(lcQuery, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*?)\s*$", "SELECT $2 LIMIT $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            lcQuery = Regex.Replace(lcQuery, "\(NOLOCK\)", "", RegexOptions.IgnoreCase)
            lcQuery = Regex.Replace(lcQuery, "^\s*DELETE\s+(?!FROM\b)(\w+)", "DELETE FROM $1", RegexOptions.IgnoreCase)
            Return Regex.Replace(lcQuery, "GETDATE\(\)", "LOCALTIMESTAMP", RegexOptions.IgnoreCase)
        End Function
    End Class

End Namespace
