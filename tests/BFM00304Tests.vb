''' <summary>
''' The booking lookups, on a venue open 08:00-12:00 in two-hour slots, with bookings on 3 Feb 2026.
''' </summary>
Public Class BFM00304Tests
    ''' <summary>
    ''' A new key per test instance, and xUnit makes one instance per test, so the rows each test
    ''' inserts never meet another test's.
    ''' </summary>
    Private ReadOnly lcProperty As String = NewKey("P")
    Private ReadOnly loCls As New BFM00304CLS()

    Public Sub New()
        ' V3 is inactive, and the O'Brien facility code holds a quote, written doubled inside the
        ' SQL literal.
        Query("INSERT INTO BFM_FACILITY_VENUE VALUES ($1, 'HALL', 'V1', 'Main', '08:00', '12:00', 2, true), " &
              "($1, 'HALL', 'V2', 'Side', '08:00', '12:00', 2, true), ($1, 'HALL', 'V3', 'Old', '08:00', '12:00', 2, false), " &
              "($1, 'O''Brien', 'V9', 'Irish', '08:00', '12:00', 2, true)", lcProperty)
        ' B4 falls on the next day and B5 on venue V2, so lookups for V1 on 3 Feb must leave both
        ' out; B2 has no guest.
        Query("INSERT INTO BFM_BOOKING VALUES ($1, 'HALL', 'V1', 'B1', '20260203', '08:30', '09:30', 'Acme', 'Ann', 4, 'C', 'P'), " &
              "($1, 'HALL', 'V1', 'B2', '20260203', '09:00', '10:00', 'Acme', NULL, 2, 'N', 'U'), " &
              "($1, 'HALL', 'V1', 'B3', '20260203', '10:00', '11:00', 'Bolt', 'Bob', 1, 'C', 'U'), " &
              "($1, 'HALL', 'V1', 'B4', '20260204', '08:00', '09:00', 'Bolt', NULL, 1, 'C', 'U'), " &
              "($1, 'HALL', 'V2', 'B5', '20260203', '08:00', '09:00', 'Bolt', NULL, 1, 'C', 'U')", lcProperty)
        ' Status descriptions carry no property key, so all tests share them, and ON CONFLICT DO
        ' NOTHING lets each test's constructor insert them again.
        Query("INSERT INTO BFM_STATUS_DESCR VALUES ('BOOKING', 'C', 'en', 'Confirmed'), ('BOOKING', 'C', 'id', 'Dikonfirmasi'), " &
              "('BOOKING', 'N', 'en', 'New'), ('PAYMENT', 'P', 'en', 'Paid'), ('PAYMENT', 'U', 'en', 'Unpaid') ON CONFLICT DO NOTHING")
    End Sub

    Private Function Param() As BFM00304DTO
        Return New BFM00304DTO With {.CPROPERTY_ID = lcProperty, .CFACILITY_CODE = "HALL", .CVENUE_CODE = "V1", .CLANG_ID = "en"}
    End Function

    <Fact>
    Public Sub FacilityComboListsTheActiveFacilitiesOnly()
        Facility(lcProperty, "POOL", "Pool", True)
        Facility(lcProperty, "GYM", "Gym", True)
        Facility(lcProperty, "SPA", "Spa", False)

        Dim loRows = loCls.getCmbFacilityList4(Param())

        ' SPA is inactive and left out; the order is asserted too, GYM before POOL.
        Assert.Equal({"GYM Gym", "POOL Pool"}, loRows.Select(Function(r) r.CFACILITY_CODE & " " & r.CFACILITY_NAME))
    End Sub

    <Fact>
    Public Sub VenueComboListsTheFacilitysActiveVenuesEvenUnderACodeWithAQuote()
        Dim loParam = Param()
        Assert.Equal({"V1 Main", "V2 Side"}, loCls.getCmbVenueList4(loParam).Select(Function(r) r.CVENUE_CODE & " " & r.CVENUE_NAME))

        loParam.CFACILITY_CODE = "O'Brien"
        Assert.Equal("Irish", Assert.Single(loCls.getCmbVenueList4(loParam)).CVENUE_NAME)
    End Sub

    <Fact>
    Public Sub ScheduleCountsEachSlotsBookingsPerDayAndLeavesDaysPastTheMonthEmpty()
        Dim loParam = Param()
        loParam.CYEAR = "2026"
        loParam.CMONTH = "02"

        Dim loRows = loCls.getViewList4(loParam)

        Assert.Equal({"08:00 - 10:00", "10:00 - 12:00"}, loRows.Select(Function(r) r.CNAME))
        ' On day 3, B1 and B2 fall in the 08:00 - 10:00 slot and B3 in the 10:00 - 12:00 one,
        ' giving 2 and 1; B4 makes day 4 read 1 and 0.
        Assert.Equal({"2", "1"}, loRows.Select(Function(r) r.C03))
        Assert.Equal({"1", "0"}, loRows.Select(Function(r) r.C04))
        Assert.Equal({"0", "0"}, loRows.Select(Function(r) r.C28))
        ' February 2026 has 28 days, so day 28 is still counted and days 29 to 31 stay Nothing.
        Assert.All(loRows, Sub(r) Assert.Equal(New String() {Nothing, Nothing, Nothing}, {r.C29, r.C30, r.C31}))
    End Sub

    <Fact>
    Public Sub HintTotalsTheSlotsBookingsGuestsAndTenants()
        Dim loParam = Param()
        loParam.CBOOKING_DATE = "20260203"
        loParam.CSELECTED_TIME = "08:00"
        loParam.CSELECTED_SLOT = "10:00"

        Dim loHint = loCls.getHintInfo4(loParam)

        ' B1 and B2 fall in the slot, so there are two bookings, one guest because B2's is NULL,
        ' and one tenant because both are Acme's.
        Assert.Equal({2, 1, 1}, {loHint.ITOTAL_BOOKING, loHint.ITOTAL_GUEST, loHint.ITOTAL_TENANT})
    End Sub

    <Fact>
    Public Sub DailyListGivesTheDatesBookingsWithDescriptionsInTheLanguage()
        Dim loParam = Param()
        loParam.CBOOKING_DATE = "20260203"

        Dim loRows = loCls.getDailyList4(loParam)

        ' Rows come in start-time order; B4 (another day) and B5 (venue V2) are not listed.
        Assert.Equal({"B1 08:30 Confirmed Paid", "B2 09:00 New Unpaid", "B3 10:00 Confirmed Unpaid"},
                     loRows.Select(Function(r) $"{r.CBOOKING_NO} {r.CBOOKING_START_TIME} {r.CBOOKING_STATUS_DESCR} {r.CPAYMENT_STATUS_DESCR}"))
        Assert.Equal(4, loRows(0).ITOTAL_PERSON)

        loParam.CBOOKING_START_TIME = "10:00"
        loParam.CLANG_ID = "id"
        Assert.Equal("Dikonfirmasi", Assert.Single(loCls.getDailyList4(loParam)).CBOOKING_STATUS_DESCR)
    End Sub

End Class
