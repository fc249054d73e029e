Imports Npgsql

''' <summary>
''' Inserts the rows a test needs, by parameters, under keys of its own, and reads back what a job
''' wrote.
''' </summary>
Public Module TestDb

    Public Function NewKey(pcPrefix As String) As String
        ' The prefix plus the first 12 hex digits of a new GUID, so NewKey("P") gives 13
        ' characters.
        Return pcPrefix & Guid.NewGuid().ToString("N").Substring(0, 12)
    End Function

    ''' <summary>
    ''' Opens a connection of its own for each call, binds the values in turn to $1, $2 and so on,
    ''' and gives every row as an object array, or an empty list for statements that return none.
    ''' </summary>
    Public Function Query(pcSql As String, ParamArray poValues As Object()) As List(Of Object())
        Dim loRows As New List(Of Object())
        Using loConn As New NpgsqlConnection(Environment.GetEnvironmentVariable("R_DefaultConnectionString"))
            loConn.Open()
            Using loCmd As New NpgsqlCommand(pcSql, loConn)
                For Each loValue In poValues
                    ' Nothing is sent as DBNull, so StorageSetup can pass a missing provider as
                    ' SQL NULL.
                    loCmd.Parameters.Add(New NpgsqlParameter With {.Value = If(loValue, DBNull.Value)})
                Next
                Using loReader = loCmd.ExecuteReader()
                    While loReader.Read()
                        Dim loRow(loReader.FieldCount - 1) As Object
                        loReader.GetValues(loRow)
                        loRows.Add(loRow)
                    End While
                End Using
            End Using
        End Using
        Return loRows
    End Function

    Public Sub Facility(pcProperty As String, pcCode As String, pcName As String, plActive As Boolean)
        Query("INSERT INTO BFM_FACILITY VALUES ($1, $2, $3, $4)", pcProperty, pcCode, pcName, plActive)
    End Sub

    Public Sub Rule(pcProperty As String, pcFacility As String, pcRulesCode As String, pcDescription As String)
        ' Values go in by column position, with TEST and the current time filling the last four
        ' columns.
        Query("INSERT INTO BFM_FACILITY_RULES VALUES ($1, $2, $3, $4, 'TEST', LOCALTIMESTAMP, 'TEST', LOCALTIMESTAMP)",
              pcProperty, pcFacility, pcRulesCode, pcDescription)
    End Sub

End Module
