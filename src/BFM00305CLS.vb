' Reads and saves facility rules for a property. Each rule has images whose bytes are kept in
' database rows and also uploaded to a document storage service. R_Display loads one rule through
' a stored procedure and then loads its image rows on a new connection. R_Saving writes the rule,
' rebuilds its image rows and syncs the stored files, all under one transaction scope. The other
' public functions are lookups that each open their own connection, collect any exception into an
' R_Exception, and throw it only after the connection is closed in Finally.
Imports R_Common
Imports R_BackEnd
Imports System.Data.Common
Imports BFM00300Common

Imports RSP_BF_MAINTAIN_FACILITYResources

Imports R_StorageCommon
Imports R_Storage

Public Class BFM00305CLS
    Inherits R_BusinessObject(Of BFM00305DTO)

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a quoted SQL literal, e.g. O'Brien
    ''' becomes O''Brien. Nothing passes through as Nothing, which String.Format then writes as an
    ''' empty string.
    ''' </summary>
    Private Shared Function EscapeSql(pcValue As String) As String
        If pcValue Is Nothing Then
            Return Nothing
        End If
        Return pcValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Lists the properties available to the given company and user from a table-valued function.
    ''' An error is thrown only after the connection is released, so the caller gets either the full
    ''' result or an exception.
    ''' </summary>
    Public Function GetCmbProperty(poParam As BFM00305DTO) As List(Of ComboBoxDTO)
        Dim loDb As New R_Db()
        Dim loEx As New R_Exception()
        Dim loReturn As List(Of ComboBoxDTO) = New List(Of ComboBoxDTO)
        Dim loConn As DbConnection
        Dim lcQuery As String

        Try
            loConn = loDb.GetConnection("")

            ' The N prefix sends both values as Unicode literals.
            lcQuery = String.Format(" SELECT CPROPERTY_ID, CPROPERTY_NAME FROM RFT_GET_USER_PROPERTY_LIST (N'{0}', N'{1}') ",
                                    EscapeSql(poParam.CCOMPANY_ID), EscapeSql(poParam.CUSER_ID))


            loReturn = loDb.SqlExecObjectQuery(Of ComboBoxDTO)(lcQuery, loConn, False)


        Catch ex As Exception
            loEx.Add(ex)
        Finally
            ' loConn is still Nothing when GetConnection itself threw, so the check keeps Finally
            ' from failing a second time.
            If Not loConn Is Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()

        Return loReturn
    End Function

    ''' <summary>
    ''' Returns True when at least one BFM_FACILITY_RULES row exists for the property and facility
    ''' code. The connection is opened before the Try, so a failure to connect throws directly and
    ''' is not collected into loEx.
    ''' </summary>
    Public Function cekEnabledAddEdit(poEntity As BFM00305DTO) As Boolean
        Dim loEx As New R_Exception()
        Dim lcquery As String
        Dim liCounter As Integer
        Dim lbrtn As Boolean = False
        Dim loDb As R_Db
        Dim loConn As DbConnection

        loDb = New R_Db()
        loConn = loDb.GetConnection("")

        Try

            lcquery = String.Format("SELECT TOP 1 1 " +
                                    "FROM BFM_FACILITY_RULES (NOLOCK) " +
                                    "WHERE CPROPERTY_ID = '{0}' and CFACILITY_CODE = '{1}'",
                                       EscapeSql(poEntity.CPROPERTY_ID), EscapeSql(poEntity.CFACILITY_CODE))
            ' TOP 1 1 yields either one row holding 1 or no rows. FirstOrDefault turns no rows
            ' into 0, so liCounter is 1 only when a matching rule exists.
            liCounter = loDb.SqlExecObjectQuery(Of Integer)(lcquery, loConn, False).FirstOrDefault

            If liCounter = 1 Then
                lbrtn = True
            Else
                lbrtn = False
            End If

            ' The query text is logged only after it ran; on failure only the exception message is
            ' logged.
            Logger.Log.Debug("Execute Query : " & lcquery)

        Catch ex As Exception
            loEx.Add(ex)
            Logger.Log.Error(ex.Message)
        Finally
            If Not loConn Is Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If

                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()

        Return lbrtn
    End Function


    ''' <summary>
    ''' Gets the facilities of a property by passing CLANG_ID as the culture id, along with a fixed
    ''' third argument of 1, to the listing procedure.
    ''' </summary>
    Public Function getFacilityList(poParam As BFM00300DTO) As List(Of BFM00300CommonDTO)
        Dim loDb As New R_Db()
        Dim loEx As New R_Exception()
        Dim loReturn As List(Of BFM00300CommonDTO) = New List(Of BFM00300CommonDTO)
        Dim loConn As DbConnection
        Dim lcQuery As String

        Try
            loConn = loDb.GetConnection("")

            lcQuery = String.Format("DECLARE @CPROPERTY_ID VARCHAR(20) = '{0}' " +
                           "DECLARE @CCULTURE_ID	VARCHAR(20) = '{1}' " +
                           "EXEC RSP_BF_GET_FACILITY_LIST @CPROPERTY_ID, @CCULTURE_ID, 1 ",
                           EscapeSql(poParam.CPROPERTY_ID), EscapeSql(poParam.CLANG_ID))

            loReturn = loDb.SqlExecObjectQuery(Of BFM00300CommonDTO)(lcQuery, loConn, False)

        Catch ex As Exception
            loEx.Add(ex)
        Finally
            If Not loConn Is Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()

        Return loReturn
    End Function

    ''' <summary>
    ''' Loads the rule for a property, facility and culture, keeping only the first row returned.
    ''' When the procedure returns no row the result is Nothing and the image query is skipped.
    ''' </summary>
    Protected Overrides Function R_Display(poEntity As BFM00305DTO) As BFM00305DTO
        Dim loDb As New R_Db()
        Dim lc_Stmt As String
        Dim conn As DbConnection
        Dim loEx As New R_Exception
        Dim loResult As New BFM00305DTO

        Try
            conn = loDb.GetConnection("")
            lc_Stmt = String.Format("DECLARE @CPROPERTY_ID VARCHAR(20) = '{0}' " +
                                    "DECLARE @CFACILITY_CODE	VARCHAR(20) = '{1}' " +
                                    "DECLARE @CCULTURE_ID	VARCHAR(20) = '{2}' " +
                                    "EXEC RSP_BF_GET_FACILITY_RULES @CPROPERTY_ID, @CFACILITY_CODE, @CCULTURE_ID ",
                                    EscapeSql(poEntity.CPROPERTY_ID), EscapeSql(poEntity.CFACILITY_CODE), EscapeSql(poEntity.CLANG_ID))
            loResult = loDb.SqlExecObjectQuery(Of BFM00305DTO)(lc_Stmt, conn, False).FirstOrDefault

            If Not (loResult Is Nothing) Then
                ' The first connection is disposed and a fresh one is taken for the image query.
                ' Finally then closes only this second connection.
                conn.Dispose()
                conn = loDb.GetConnection("")
                ' Filters by the CRULES_CODE the procedure returned rather than by the caller's
                ' entity, so the images belong to the rule actually displayed.
                lc_Stmt = String.Format("SELECT CIMAGE_ID, ORULES_IMAGE, CSTORAGE_ID, CFILE_EXTENSION " +
                        "FROM BFM_FACILITY_RULES_IMAGE " +
                        "WHERE CPROPERTY_ID = '{0}' " +
                        " AND CFACILITY_CODE = '{1}' " +
                        " AND CRULES_CODE = '{2}'",
                        EscapeSql(poEntity.CPROPERTY_ID), EscapeSql(poEntity.CFACILITY_CODE), EscapeSql(loResult.CRULES_CODE))

                loResult.ORULE_IMAGES = loDb.SqlExecObjectQuery(Of BFM00300ImageDTO)(lc_Stmt, conn, False)
            End If
        Catch ex As Exception
            loEx.Add(ex)
        Finally
            If Not conn Is Nothing Then
                If conn.State <> ConnectionState.Closed Then
                    conn.Close()
                End If
                conn.Dispose()
                conn = Nothing
            End If
        End Try
        loEx.ThrowExceptionIfErrors()

        Return loResult
    End Function

    ''' <summary>
    ''' In edit mode this removes existing image rows first, then saves the rule, then uploads
    ''' and inserts each incoming image, and last removes the old stored files. The rows are
    ''' written in one transaction that commits only when no step recorded an error.
    ''' </summary>
    Protected Overrides Sub R_Saving(poNewEntity As BFM00305DTO, poCRUDMode As R_Common.eCRUDMode)
        Dim loDb As New R_Db()
        Dim lc_Stmt As String
        Dim loConn As DbConnection
        Dim loCmd As DbCommand
        Dim loParam As DbParameter
        Dim loEx As New R_Exception
        Dim lcCRUDMode As String
        Dim loResLst As List(Of BFM00300ImageDTO)
        Dim loResult As BFM00300ImageDTO
        Dim loStorageSetup As StorageSetupDTO
        Dim loRtnSave As R_SaveResult
        Dim loDelete As R_StorageCommon.R_DeleteParameter
        Dim loScope As System.Transactions.TransactionScope

        ' One command object is reused for the rule procedure and for every image insert. Its
        ' parameter list is therefore cleared before each insert.
        loCmd = loDb.GetCommand("", 0)

        lcCRUDMode = ""
        loResLst = New List(Of BFM00300ImageDTO)

        Dim loDummy As New Resources_Dummy_Class

        ' The scope is created before the connection opens, so the connection can join the ambient
        ' transaction. Disposing the scope without Complete rolls back every row written below.
        loScope = New System.Transactions.TransactionScope
        Try
            'Set Connection 
            loConn = loDb.GetConnection("")


            With poNewEntity
                If (poCRUDMode = R_Common.eCRUDMode.AddMode) Then
                    lcCRUDMode = "ADD"
                Else
                    lcCRUDMode = "EDIT"

                    ' The old image rows are read before they are deleted, because their
                    ' CSTORAGE_ID values are needed at the end to remove the old stored files.
                    lc_Stmt = String.Format("SELECT CIMAGE_ID, ORULES_IMAGE, CFILE_EXTENSION, CSTORAGE_ID FROM BFM_FACILITY_RULES_IMAGE WHERE CPROPERTY_ID = '" + EscapeSql(poNewEntity.CPROPERTY_ID) + "' AND CFACILITY_CODE = '" + EscapeSql(poNewEntity.CFACILITY_CODE) + "' AND CRULES_CODE = '" + EscapeSql(poNewEntity.CRULES_CODE) + "' ")
                    loResLst = loDb.SqlExecObjectQuery(Of BFM00300ImageDTO)(lc_Stmt, loConn, False)

                    ' Runs only in edit mode. Every image row for the rule is deleted and then
                    ' rebuilt from ORULE_IMAGES, so the incoming list must hold the full set of
                    ' images to keep.
                    lc_Stmt = String.Format(" DELETE BFM_FACILITY_RULES_IMAGE " + _
                                            " WHERE CPROPERTY_ID = '{0}' " + _
                                            " AND CFACILITY_CODE = '{1}' " + _
                                            " AND CRULES_CODE = '{2}'",
                                            EscapeSql(.CPROPERTY_ID), EscapeSql(.CFACILITY_CODE), EscapeSql(.CRULES_CODE))

                    loDb.SqlExecNonQuery(lc_Stmt, loConn, False, 0)
                End If

                ' lcCRUDMode tells the procedure whether to insert or update the rule, e.g.
                ' AddMode sends ADD and any other mode sends EDIT.
                lc_Stmt = String.Format("EXEC RSP_BF_MAINTAIN_FACILITY_RULES '{0}', '{1}', N'{2}', N'{3}', '{4}', '{5}'",
                                        EscapeSql(.CPROPERTY_ID), _
                                        EscapeSql(.CFACILITY_CODE), _
                                        EscapeSql(.CRULES_CODE), _
                                        EscapeSql(.CRULES_DESCRIPTION), _
                                        lcCRUDMode, _
                                        EscapeSql(.CUSER_ID))
                loCmd.CommandText = lc_Stmt

                ' A failure here is recorded but does not stop the image processing. All
                ' collected errors are thrown together at the end, and nothing is committed.
                Try
                    loDb.SqlExecNonQuery(loConn, loCmd, False)
                Catch ex As Exception
                    loEx.Add(ex)
                End Try

                ' The storage setup is matched by using the property id as the company id. Only
                ' the first matching row is used.
                lc_Stmt = String.Format("SELECT * " +
                                        "FROM STORAGE_DATA_SETUP " +
                                        "WHERE CCOMPANY_ID = '" + EscapeSql(poNewEntity.CPROPERTY_ID) + "' ")
                loStorageSetup = loDb.SqlExecObjectQuery(Of StorageSetupDTO)(lc_Stmt, loConn, False).FirstOrDefault


                If .ORULE_IMAGES IsNot Nothing Then
                    ' Iterates over a copy of the list. Each pass closes the connection around the
                    ' storage upload and reopens it for the row insert.
                    For Each loResult In .ORULE_IMAGES.ToList
                        loConn.Close()
                        Dim loAdd As R_StorageCommon.R_AddParameter
                        Dim loStorageType As R_StorageCommon.R_EStorageType
                        Dim loStorageProvider As R_StorageCommon.R_EProviderForCloudStorage
                        If loStorageSetup IsNot Nothing Then
                            ' A CSTORAGE_TYPE of "0" stores files in the database. A value of "1"
                            ' stores them in the cloud and also needs a provider.
                            If loStorageSetup.CSTORAGE_TYPE = "0" Then
                                loStorageType = R_StorageCommon.R_EStorageType.Database
                            ElseIf loStorageSetup.CSTORAGE_TYPE = "1" Then
                                loStorageType = R_StorageCommon.R_EStorageType.CloudStorage
                                ' The provider id is trimmed and lowercased before comparison, so
                                ' " Azure " maps to Azure and "GOOGLE" maps to GCS.
                                If loStorageSetup.CSTORAGE_PROVIDER_ID.ToLower.Trim.Equals("azure") = True Then
                                    loStorageProvider = R_StorageCommon.R_EProviderForCloudStorage.Azure
                                ElseIf loStorageSetup.CSTORAGE_PROVIDER_ID.ToLower.Trim.Equals("google") = True Then
                                    loStorageProvider = R_StorageCommon.R_EProviderForCloudStorage.GCS
                                Else
                                    ' Any other provider ends the loop. Files already
                                    ' uploaded in earlier passes stay in place, their rows
                                    ' are rolled back, and the outer Catch records the error.
                                    Throw New Exception("Storage Provider is empty")
                                End If

                            End If

                            loAdd = New R_StorageCommon.R_AddParameter
                            With loAdd
                                .UserId = poNewEntity.CUSER_ID
                                .StorageType = loStorageType
                                .ProviderCloudStorage = loStorageProvider

                                With .BusinessKeyParameter
                                    ' The file is keyed by property, facility, rule and image id
                                    ' in CKEY01 to CKEY04. The remaining keys are blank, so the
                                    ' same four values always address the same business key.
                                    .CCOMPANY_ID = poNewEntity.CPROPERTY_ID
                                    .CDATA_TYPE = "BFM_FACILITY_RULES_IMAGE"
                                    .CKEY01 = poNewEntity.CPROPERTY_ID
                                    .CKEY02 = poNewEntity.CFACILITY_CODE
                                    .CKEY03 = poNewEntity.CRULES_CODE
                                    .CKEY04 = loResult.CIMAGE_ID
                                    .CKEY05 = ""
                                    .CKEY06 = ""
                                    .CKEY07 = ""
                                    .CKEY08 = ""
                                    .CKEY09 = ""
                                    .CKEY10 = ""
                                End With

                                'Convert Value Image Rules to storage Value
                                .UploadData = loResult.ORULES_IMAGE
                                .FileName = loResult.CIMAGE_ID
                                ' Drops the first character of the extension, e.g. ".png" becomes
                                ' "png". A blank or whitespace extension gives "".
                                .FileExtension = If(String.IsNullOrWhiteSpace(loResult.CFILE_EXTENSION) = False, Microsoft.VisualBasic.Right(loResult.CFILE_EXTENSION, loResult.CFILE_EXTENSION.Length - 1), "")

                            End With

                            ' The StorageId in the returned save result is written into the new
                            ' image row, which lets a later edit delete this file.
                            loRtnSave = R_StorageUtility.AddFile(loAdd, "R_StorageConnectionString")
                        Else
                            ' A property without a storage setup row stops at the first image.
                            ' When there are no images this error is never raised, and the rule
                            ' alone can commit.
                            Throw New Exception("Storage Setup not found")
                        End If


                        loConn.Open()

                        ' The image bytes go through the @OIMAGE parameter rather than formatted
                        ' text. Placeholder {5} fills both CUPDATE_BY and CCREATE_BY with the same
                        ' user id.
                        lc_Stmt = String.Format(" INSERT INTO BFM_FACILITY_RULES_IMAGE(CPROPERTY_ID, CFACILITY_CODE, CRULES_CODE, CIMAGE_ID, CFILE_EXTENSION, ORULES_IMAGE, CUPDATE_BY, DUPDATE_DATE, CCREATE_BY, DCREATE_DATE, CSTORAGE_ID)" +
                                                "VALUES ('{0}','{1}','{2}','{3}','{4}', @OIMAGE, '{5}', GETDATE(), '{5}', GETDATE(), '{6}')",
                                                EscapeSql(.CPROPERTY_ID),
                                                EscapeSql(.CFACILITY_CODE),
                                                EscapeSql(.CRULES_CODE),
                                                EscapeSql(loResult.CIMAGE_ID),
                                                EscapeSql(loResult.CFILE_EXTENSION),
                                                EscapeSql(.CUSER_ID),
                                                EscapeSql(loRtnSave.StorageId))

                        ' Clearing the parameters removes the @OIMAGE parameter left from the
                        ' previous pass, so each insert carries exactly one.
                        loCmd.Parameters.Clear()
                        loCmd.CommandText = lc_Stmt

                        loParam = loDb.GetParameter("")
                        With loParam
                            .ParameterName = "@OIMAGE"
                            .DbType = DbType.Binary
                            .Value = loResult.ORULES_IMAGE
                        End With
                        loCmd.Parameters.Add(loParam)

                        ' A failed insert is collected and the loop moves on to the next image.
                        ' The collected error then blocks both the old-file deletion and the
                        ' commit.
                        Try
                            loDb.SqlExecNonQuery(loConn, loCmd, False)
                        Catch ex As Exception
                            loEx.Add(ex)
                        End Try

                    Next


                End If

                ' The old stored files go only once the rule and every image saved without an
                ' error, so a failed edit keeps them with the rows the rollback restores.
                If loEx.HasError = False AndAlso loResLst IsNot Nothing AndAlso loResLst.Count > 0 Then
                    '[START] Delete Image Rules di Storage Document
                    loConn.Close()
                    ' Only old rows that have a non-blank CSTORAGE_ID have a stored file to
                    ' delete; rows without one are skipped.
                    For Each loResult In loResLst
                        If String.IsNullOrWhiteSpace(loResult.CSTORAGE_ID) = False Then
                            loDelete = New R_StorageCommon.R_DeleteParameter
                            With loDelete
                                .StorageId = loResult.CSTORAGE_ID
                                .UserId = poNewEntity.CUSER_ID
                            End With
                            R_StorageUtility.DeleteFile(loDelete, "R_StorageConnectionString")
                        End If

                    Next
                    loConn.Open()

                    '[END] Delete Image Rules di Storage Document
                End If

            End With

            ' The transaction commits only when loEx is empty, which covers the rule procedure,
            ' every upload, every insert and the old-file deletion.
            If loEx.HasError = False Then
                loScope.Complete()
            End If

        Catch ex As Exception
            loEx.Add(ex)
        Finally
            If Not loConn Is Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
            loScope.Dispose()
        End Try

        ' All collected errors are raised together, after the connection and the scope have been
        ' disposed.
        If loEx.HasError Then
            loEx.ThrowExceptionIfErrors()
        End If
    End Sub

    Protected Overrides Sub R_Deleting(poEntity As BFM00305DTO)
    End Sub
End Class

''' <summary>
''' Carries both the lookup context (company, user and language, the last passed as culture) and the
''' rule fields. ORULE_IMAGES is filled by R_Display and is read by R_Saving as the complete set of
''' images to keep.
''' </summary>
<Serializable()> _
Public Class BFM00305DTO
    Inherits R_DTOBase

    Public Property CCOMPANY_ID As String
    Public Property CUSER_ID As String
    Public Property CLANG_ID As String


    Public Property CPROPERTY_ID As String
    Public Property CFACILITY_CODE As String
    Public Property CFACILITY_NAME As String
    Public Property LACTIVE As Boolean
    Public Property CUPDATE_BY As String
    Public Property DUPDATE_DATE As Date
    Public Property CCREATE_BY As String
    Public Property DCREATE_DATE As Date


    Public Property CRULES_CODE As String
    Public Property CRULES_DESCRIPTION As String
    Public Property ORULES_DESCRIPTION As Byte()
    Public Property CFACILITY_DISPLAY As String

    Public Property ORULE_IMAGES As List(Of BFM00300ImageDTO)

End Class

''' <summary>
''' Holds one shared R_LoggerBase created for the Logger type. The private constructor leaves the
''' shared Log property as the only way in.
''' </summary>
Public Class Logger
    Private Sub New()
    End Sub

    Private Shared loLogger As R_LoggerBase = New R_LoggerBase(GetType(Logger))

    Public Shared ReadOnly Property Log() As R_LoggerBase
        Get
            Return loLogger
        End Get
    End Property

End Class

''' <summary>
''' Holds the STORAGE_DATA_SETUP row read in R_Saving. CSTORAGE_TYPE and CSTORAGE_PROVIDER_ID decide
''' where each uploaded image file goes.
''' </summary>
<Serializable()> _
Public Class StorageSetupDTO
    Public Property CCOMPANY_ID As String
    Public Property CSTORAGE_TYPE As String
    Public Property CSTORAGE_PROVIDER_ID As String
End Class
