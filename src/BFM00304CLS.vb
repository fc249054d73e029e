' Reads facility, venue, schedule, booking-total and daily-booking data by running stored
' procedures and mapping their rows onto DTOs. Every public query method follows one path: open a
' connection from R_Db, build a T-SQL batch whose values are escaped by SqlText and embedded as
' quoted literals, run it through SqlExecObjectQuery, collect any exception in an R_Exception,
' close and dispose the connection, and only then raise the error. No state is shared between
' calls; each method creates its own R_Db and connection, so the methods need no particular order.
Imports R_BackEnd
Imports R_Common
Imports System.Data.Common
Imports BFM00300Common
Public Class BFM00304CLS
    Inherits R_BusinessObject(Of BFM00304DTO)

    ''' <summary>
    ''' Makes a value fit inside a single-quoted SQL literal by doubling each apostrophe, so O'Brien
    ''' becomes O''Brien and the server reads it back as O'Brien. Nothing is returned as Nothing,
    ''' which String.Format then writes as nothing between the quotes.
    ''' </summary>
    Private Shared Function SqlText(poValue As Object) As String
        If poValue Is Nothing Then
            Return Nothing
        End If
        Return poValue.ToString().Replace("'", "''")
    End Function

    Public Function getCmbFacilityList4(poParam As BFM00304DTO) As List(Of BFM00300CommonDTO)
        '===================================================================================
        ' 2021/09/30 Get comboBox facility list
        '===================================================================================
        Dim loDb As New R_Db()
        Dim loConn As DbConnection
        Dim loEx As New R_Exception()
        Dim loQuery As String
        Dim loResult As List(Of BFM00300CommonDTO) = New List(Of BFM00300CommonDTO)()

        Try
            ' loConn stays Nothing if GetConnection throws, which is why the Finally block checks
            ' it before closing.
            loConn = loDb.GetConnection("")
            ' Values assigned to the VARCHAR(20) variables are cut by SQL Server to their first 20
            ' characters before the procedure sees them; the third procedure argument is the
            ' constant 0.
            loQuery = String.Format("DECLARE @CPROPERTY_ID VARCHAR(20) = '{0}' " &
                                    "DECLARE @CCULTURE_ID	VARCHAR(20) = '{1}' " &
                                    "EXEC RSP_BF_GET_FACILITY_LIST @CPROPERTY_ID, @CCULTURE_ID, 0 ",
                                    SqlText(poParam.CPROPERTY_ID), SqlText(poParam.CLANG_ID))
            ' If this call fails, loResult keeps the empty list created above, but the collected
            ' error is raised after cleanup anyway.
            loResult = loDb.SqlExecObjectQuery(Of BFM00300CommonDTO)(loQuery, loConn, False)

        Catch ex As Exception
            ' The exception is stored rather than thrown so the Finally block can release the
            ' connection first.
            loEx.Add(ex)
        Finally
            ' Close runs only on a connection that is not already closed, and Dispose runs
            ' whenever a connection was obtained.
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        ' Any error gathered in the Try block is raised here, after the connection is released, so
        ' the return below is reached only on success.
        loEx.ThrowExceptionIfErrors()
        Return loResult
    End Function

    Public Function getCmbVenueList4(poParam As BFM00304DTO) As List(Of BFM00300CommonDTO)
        '===================================================================================
        ' 1 Oct 2021 Get Combo List Venue
        '===================================================================================
        Dim loDb As New R_Db()
        Dim loConn As DbConnection
        Dim loEx As New R_Exception()
        Dim loQuery As String
        Dim loResult As List(Of BFM00300CommonDTO) = New List(Of BFM00300CommonDTO)()

        Try
            loConn = loDb.GetConnection("")
            ' EXEC passes arguments by position, so the order property, facility, culture must
            ' match the procedure's parameter list.
            loQuery = String.Format("DECLARE @CPROPERTY_ID VARCHAR(20) = '{0}' " &
                                    "DECLARE @CFACILITY_CODE	VARCHAR(20) = '{1}' " &
                                    "DECLARE @CCULTURE_ID	VARCHAR(20) = '{2}' " &
                                    "EXEC RSP_BF_GET_VENUE_LIST @CPROPERTY_ID, @CFACILITY_CODE, @CCULTURE_ID ",
                                    SqlText(poParam.CPROPERTY_ID), SqlText(poParam.CFACILITY_CODE), SqlText(poParam.CLANG_ID))
            loResult = loDb.SqlExecObjectQuery(Of BFM00300CommonDTO)(loQuery, loConn, False)

        Catch ex As Exception
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()
        Return loResult
    End Function

    Public Function getViewList4(poParam As BFM00304DTO) As List(Of BFM00300CommonDTO)
        '===================================================================================
        ' 1 Oct 2021 Get View List 
        '===================================================================================
        Dim loDb As New R_Db()
        Dim loConn As DbConnection
        Dim loEx As New R_Exception()
        Dim loQuery As String
        Dim loResult As List(Of BFM00300CommonDTO) = New List(Of BFM00300CommonDTO)()

        Try
            loConn = loDb.GetConnection("")
            ' CYEAR and CMONTH are not declared as variables but passed straight in as quoted
            ' literals in the fourth and fifth positions, so the 20-character cut does not apply
            ' to them; their apostrophes are still doubled by SqlText.
            loQuery = String.Format("DECLARE @CPROPERTY_ID VARCHAR(20) = '{0}' " &
                                    "DECLARE @CFACILITY_CODE	VARCHAR(20) = '{1}' " &
                                    "DECLARE @CVENUE_CODE	VARCHAR(20) = '{2}' " &
                                    "EXEC RSP_BF_GET_FACILITY_SCHEDULE @CPROPERTY_ID, @CFACILITY_CODE, @CVENUE_CODE, " &
                                    "'{3}','{4}' ",
                                    SqlText(poParam.CPROPERTY_ID), SqlText(poParam.CFACILITY_CODE), SqlText(poParam.CVENUE_CODE),
                                    SqlText(poParam.CYEAR), SqlText(poParam.CMONTH))
            loResult = loDb.SqlExecObjectQuery(Of BFM00300CommonDTO)(loQuery, loConn, False)
        Catch ex As Exception
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()
        Return loResult
    End Function

    Public Function getHintInfo4(poParam As BFM00304DTO) As BFM00304DTO
        '===================================================================================
        ' 4 Oct 2021 Get Hint Box Information
        '===================================================================================
        Dim loDb As New R_Db()
        Dim loConn As DbConnection
        Dim loEx As New R_Exception()
        Dim loQuery As String
        Dim loResult As BFM00304DTO = New BFM00304DTO()

        Try
            loConn = loDb.GetConnection("")
            ' Booking date, selected time and selected slot follow the three declared keys as
            ' quoted literals, in the order the procedure's parameters expect.
            loQuery = String.Format("DECLARE @CPROPERTY_ID VARCHAR(20) = '{0}' " &
                                    "DECLARE @CFACILITY_CODE	VARCHAR(20) = '{1}' " &
                                    "DECLARE @CVENUE_CODE	VARCHAR(20) = '{2}' " &
                                    "EXEC RSP_BF_GET_TOTAL_BOOKING_INFO @CPROPERTY_ID, @CFACILITY_CODE, @CVENUE_CODE, " &
                                    "'{3}','{4}','{5}' ",
                                    SqlText(poParam.CPROPERTY_ID), SqlText(poParam.CFACILITY_CODE), SqlText(poParam.CVENUE_CODE),
                                    SqlText(poParam.CBOOKING_DATE), SqlText(poParam.CSELECTED_TIME), SqlText(poParam.CSELECTED_SLOT))
            ' FirstOrDefault keeps only the first row; when the procedure returns no rows it gives
            ' Nothing, which replaces the new DTO created above, so callers must handle a Nothing
            ' result.
            loResult = loDb.SqlExecObjectQuery(Of BFM00304DTO)(loQuery, loConn, False).FirstOrDefault()
        Catch ex As Exception
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()
        Return loResult
    End Function

    ''' <summary>
    ''' Delete and save do nothing here and display returns Nothing, so the base class's CRUD flow
    ''' yields no data and this object is used through its query methods.
    ''' </summary>
    Protected Overrides Sub R_Deleting(ByVal poEntity As BFM00304DTO)
    End Sub

    Protected Overrides Sub R_Saving(ByVal poNewEntity As BFM00304DTO, ByVal poCRUDMode As R_Common.eCRUDMode)
    End Sub

    Protected Overrides Function R_Display(ByVal poEntity As BFM00304DTO) As BFM00304DTO
        Return Nothing
    End Function

    Public Function getDailyList4(poParam As BFM00304DTO) As List(Of BFM00300CommonDTO)
        '===================================================================================
        ' 4 Oct 2021 Get Booking Daily List
        '===================================================================================
        Dim loDb As New R_Db()
        Dim loConn As DbConnection
        Dim loEx As New R_Exception()
        Dim loQuery As String
        Dim loResult As List(Of BFM00300CommonDTO) = New List(Of BFM00300CommonDTO)()

        Try
            loConn = loDb.GetConnection("")
            ' Unlike the schedule and hint queries, the sixth literal here is the language code,
            ' after booking date and start time.
            loQuery = String.Format("DECLARE @CPROPERTY_ID VARCHAR(20) = '{0}' " &
                                    "DECLARE @CFACILITY_CODE	VARCHAR(20) = '{1}' " &
                                    "DECLARE @CVENUE_CODE	VARCHAR(20) = '{2}' " &
                                    "EXEC RSP_BF_GET_BOOKING_DAILY @CPROPERTY_ID, @CFACILITY_CODE, @CVENUE_CODE, " &
                                    "'{3}','{4}','{5}' ",
                                    SqlText(poParam.CPROPERTY_ID), SqlText(poParam.CFACILITY_CODE), SqlText(poParam.CVENUE_CODE),
                                    SqlText(poParam.CBOOKING_DATE), SqlText(poParam.CBOOKING_START_TIME), SqlText(poParam.CLANG_ID))
            loResult = loDb.SqlExecObjectQuery(Of BFM00300CommonDTO)(loQuery, loConn, False)
        Catch ex As Exception
            loEx.Add(ex)
        Finally
            If loConn IsNot Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()
        Return loResult
    End Function

End Class
