Imports System.IO

Public Class BFM00305Tests
    ''' <summary>
    ''' A new key per test instance; StorageSetup and the UPDATE below also use it as CCOMPANY_ID,
    ''' which is how each test gets a storage setup of its own.
    ''' </summary>
    Private ReadOnly lcProperty As String = NewKey("P")
    Private ReadOnly loCls As New BFM00305CLS()

    ''' <summary>
    ''' Rule R1 of facility POOL, with one image per id whose bytes are the id's UTF-8 text, so a
    ''' stored file reads back as its own id, as "A: A".
    ''' </summary>
    Private Function Entity(pcDescription As String, ParamArray pcImages As String()) As BFM00305DTO
        Return New BFM00305DTO With {.CPROPERTY_ID = lcProperty, .CFACILITY_CODE = "POOL", .CRULES_CODE = "R1",
            .CRULES_DESCRIPTION = pcDescription, .CUSER_ID = "ADMIN",
            .ORULE_IMAGES = pcImages.Select(Function(id) New BFM00300ImageDTO With {
                .CIMAGE_ID = id, .CFILE_EXTENSION = ".png", .ORULES_IMAGE = Text.Encoding.UTF8.GetBytes(id)}).ToList()}
    End Function

    ''' <summary>
    ''' Type "0" with no provider stores under the Database folder, and type "1" with a provider
    ''' under that cloud store's folder, as the save tests show.
    ''' </summary>
    Private Sub StorageSetup(pcType As String, pcProvider As String)
        Query("INSERT INTO STORAGE_DATA_SETUP VALUES ($1, $2, $3)", lcProperty, pcType, pcProvider)
    End Sub

    ''' <summary>The rule's image rows as "id: the stored file's content", the file looked up in the store's folder.</summary>
    Private Function StoredImages(pcStore As String) As IEnumerable(Of String)
        Return Query("SELECT CIMAGE_ID, CSTORAGE_ID FROM BFM_FACILITY_RULES_IMAGE WHERE CPROPERTY_ID = $1 ORDER BY 1", lcProperty).
            Select(Function(r) CStr(r(0)) & ": " & File.ReadAllText(StoredFile(pcStore, CStr(r(1)))))
    End Function

    Private Shared Function StoredFile(pcStore As String, pcStorageId As String) As String
        ' Files sit under the folder named by R_StorageConnectionString, in one subfolder per
        ' store, and are named by storage id.
        Return Path.Combine(Environment.GetEnvironmentVariable("R_StorageConnectionString"), pcStore, pcStorageId & ".png")
    End Function

    <Fact>
    Public Sub CekEnabledAddEditTellsWhetherTheFacilityHasItsRule()
        Rule(lcProperty, "POOL", "R1", "No diving")

        Assert.True(loCls.cekEnabledAddEdit(New BFM00305DTO With {.CPROPERTY_ID = lcProperty, .CFACILITY_CODE = "POOL"}))
        ' True only for POOL, which has rule R1; GYM has none.
        Assert.False(loCls.cekEnabledAddEdit(New BFM00305DTO With {.CPROPERTY_ID = lcProperty, .CFACILITY_CODE = "GYM"}))
    End Sub

    <Fact>
    Public Sub PropertyComboListsOnlyTheUsersPropertiesInTheCompany()
        Dim lcCompany = NewKey("C")
        Query("INSERT INTO GSM_PROPERTY VALUES ($1, 'P1', 'One'), ($1, 'P2', 'Two'), ($1, 'P3', 'Three'), ($2, 'P4', 'Four')", lcCompany, lcCompany & "X")
        ' P3 belongs to BOB, and P4, though it is ANN's, belongs to another company, so only P1
        ' and P2 may come back.
        Query("INSERT INTO GSM_PROPERTY_USER VALUES ($1, 'P1', 'ANN'), ($1, 'P2', 'ANN'), ($1, 'P3', 'BOB'), ($2, 'P4', 'ANN')", lcCompany, lcCompany & "X")

        Dim loRows = loCls.GetCmbProperty(New BFM00305DTO With {.CCOMPANY_ID = lcCompany, .CUSER_ID = "ANN"})

        Assert.Equal({"P1 One", "P2 Two"}, loRows.Select(Function(r) r.CPROPERTY_ID & " " & r.CPROPERTY_NAME))
    End Sub

    <Fact>
    Public Sub FacilityListIncludesInactiveFacilities()
        Facility(lcProperty, "POOL", "Pool", True)
        Facility(lcProperty, "SPA", "Spa", False)

        ' Unlike the booking combo, this list keeps SPA although it is inactive.
        Dim loRows = loCls.getFacilityList(New BFM00300DTO With {.CPROPERTY_ID = lcProperty, .CLANG_ID = "en"})

        Assert.Equal({"POOL", "SPA"}, loRows.Select(Function(r) r.CFACILITY_CODE))
    End Sub

    <Fact>
    Public Sub GetRecordGivesTheRuleWithItsImagesOrNothing()
        Facility(lcProperty, "POOL", "Pool", True)
        Rule(lcProperty, "POOL", "R1", "No diving")
        ' Both image rows are inserted straight into the table and share one 2-byte content, so
        ' the read can be checked without any file store.
        Query("INSERT INTO BFM_FACILITY_RULES_IMAGE (CPROPERTY_ID, CFACILITY_CODE, CRULES_CODE, CIMAGE_ID, CFILE_EXTENSION, ORULES_IMAGE, CSTORAGE_ID) " &
              "VALUES ($1, 'POOL', 'R1', 'A', '.png', $2, 'S1'), ($1, 'POOL', 'R1', 'B', '.jpg', $2, 'S2')", lcProperty, New Byte() {1, 2})

        ' Only property and facility are given, yet rule R1 comes back, with the facility shown as
        ' "code - name".
        Dim loRule = loCls.R_GetRecord(New BFM00305DTO With {.CPROPERTY_ID = lcProperty, .CFACILITY_CODE = "POOL", .CLANG_ID = "en"})

        Assert.Equal("POOL - Pool|R1|No diving", $"{loRule.CFACILITY_DISPLAY}|{loRule.CRULES_CODE}|{loRule.CRULES_DESCRIPTION}")
        Assert.Equal({"A.png S1 2", "B.jpg S2 2"}, loRule.ORULE_IMAGES.OrderBy(Function(i) i.CIMAGE_ID).
            Select(Function(i) $"{i.CIMAGE_ID}{i.CFILE_EXTENSION} {i.CSTORAGE_ID} {i.ORULES_IMAGE.Length}"))
        ' A facility without a rule gives Nothing rather than an empty rule.
        Assert.Null(loCls.R_GetRecord(New BFM00305DTO With {.CPROPERTY_ID = lcProperty, .CFACILITY_CODE = "GYM", .CLANG_ID = "en"}))

        ' Each display gives its connections back, so displaying again and again never runs out of them.
        For liDisplay As Integer = 1 To 100
            loCls.R_GetRecord(New BFM00305DTO With {.CPROPERTY_ID = lcProperty, .CFACILITY_CODE = "POOL", .CLANG_ID = "en"})
        Next
    End Sub

    <Fact>
    Public Sub SaveInAddModeStoresTheRuleAndEachImageAsAFile()
        StorageSetup("0", Nothing)

        loCls.R_SaveEntity(Entity("No diving", "A", "B"), eCRUDMode.AddMode)

        Assert.Equal("No diving", CStr(Query("SELECT CRULES_DESCRIPTION FROM BFM_FACILITY_RULES WHERE CPROPERTY_ID = $1", lcProperty).Single()(0)))
        Assert.Equal({"A: A", "B: B"}, StoredImages("Database"))
    End Sub

    <Fact>
    Public Sub SaveInEditModeReplacesTheDescriptionImagesAndFiles()
        StorageSetup("0", Nothing)
        loCls.R_SaveEntity(Entity("No diving", "A", "B"), eCRUDMode.AddMode)
        ' The old storage ids are kept so that, after the edit, their files can be checked as
        ' deleted.
        Dim loOldIds = Query("SELECT CSTORAGE_ID FROM BFM_FACILITY_RULES_IMAGE WHERE CPROPERTY_ID = $1", lcProperty).Select(Function(r) CStr(r(0))).ToList()

        ' The edit swaps images A and B for C alone, and changes the description too.
        loCls.R_SaveEntity(Entity("No running", "C"), eCRUDMode.EditMode)

        Assert.Equal("No running", CStr(Query("SELECT CRULES_DESCRIPTION FROM BFM_FACILITY_RULES WHERE CPROPERTY_ID = $1", lcProperty).Single()(0)))
        Assert.Equal({"C: C"}, StoredImages("Database"))
        Assert.All(loOldIds, Sub(id) Assert.False(File.Exists(StoredFile("Database", id))))

        ' An edit that fails part way leaves the rule, its image rows and their files as they were.
        Query("UPDATE STORAGE_DATA_SETUP SET CSTORAGE_TYPE = '1', CSTORAGE_PROVIDER_ID = 'dropbox' WHERE CCOMPANY_ID = $1", lcProperty)
        ' The unknown provider "dropbox" makes the save throw.
        Assert.Throws(Of R_Exception)(Sub() loCls.R_SaveEntity(Entity("No pets", "D"), eCRUDMode.EditMode))
        Assert.Equal("No running", CStr(Query("SELECT CRULES_DESCRIPTION FROM BFM_FACILITY_RULES WHERE CPROPERTY_ID = $1", lcProperty).Single()(0)))
        Assert.Equal({"C: C"}, StoredImages("Database"))
    End Sub

    <Fact>
    Public Sub SaveWithGoogleCloudStorageStoresUnderGCS()
        ' The provider id, with spaces and mixed case, still maps to the GCS folder.
        StorageSetup("1", " Google ")

        loCls.R_SaveEntity(Entity("No diving", "A"), eCRUDMode.AddMode)

        Assert.Equal({"A: A"}, StoredImages("GCS"))
    End Sub

    <Fact>
    Public Sub SaveThrowsTheCodesMessageForAnUnknownProviderOrAMissingStorageSetup()
        Dim loEx = Assert.Throws(Of R_Exception)(Sub() loCls.R_SaveEntity(Entity("No diving", "A"), eCRUDMode.AddMode))
        ' With no STORAGE_DATA_SETUP row for this key, the save fails with this message.
        Assert.Equal("Storage Setup not found", loEx.Message)

        StorageSetup("1", "dropbox")
        loEx = Assert.Throws(Of R_Exception)(Sub() loCls.R_SaveEntity(Entity("No diving", "A"), eCRUDMode.EditMode))
        ' Type "1" with a provider the code does not know gives this message, even though a
        ' provider id is set.
        Assert.Equal("Storage Provider is empty", loEx.Message)
    End Sub

    <Fact>
    Public Sub SaveInAddModeOfAnExistingRuleSurfacesTheDatabaseError()
        Rule(lcProperty, "POOL", "R1", "No diving")

        ' Rule R1 already exists, and Entity("Again") carries no images.
        Dim loEx = Assert.Throws(Of R_Exception)(Sub() loCls.R_SaveEntity(Entity("Again"), eCRUDMode.AddMode))

        ' PostgreSQL names a primary key table_pkey by default, so this checks that the database's
        ' own message is carried in the R_Exception.
        Assert.Contains("bfm_facility_rules_pkey", loEx.Message)
    End Sub

End Class
