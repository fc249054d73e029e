''' <summary>
''' One row of the facility, venue, schedule and daily booking lists, under BFM00304DTO's names.
''' </summary>
<Serializable()>
Public Class BFM00300CommonDTO
    Public Property CFACILITY_CODE As String
    Public Property CFACILITY_NAME As String
    Public Property CVENUE_CODE As String
    Public Property CVENUE_NAME As String
    ''' <summary>
    ''' In schedule rows this holds the slot label, as "08:00 - 10:00" for a venue open from eight
    ''' in slots of two hours.
    ''' </summary>
    Public Property CNAME As String
    ''' <summary>
    ''' C01 to C31 hold, as text, how many bookings fall in the row's slot on that day of the month,
    ''' "0" for none; days past the month's end stay Nothing, so February 2026 leaves C29 to C31
    ''' empty.
    ''' </summary>
    Public Property C01 As String
    Public Property C02 As String
    Public Property C03 As String
    Public Property C04 As String
    Public Property C05 As String
    Public Property C06 As String
    Public Property C07 As String
    Public Property C08 As String
    Public Property C09 As String
    Public Property C10 As String
    Public Property C11 As String
    Public Property C12 As String
    Public Property C13 As String
    Public Property C14 As String
    Public Property C15 As String
    Public Property C16 As String
    Public Property C17 As String
    Public Property C18 As String
    Public Property C19 As String
    Public Property C20 As String
    Public Property C21 As String
    Public Property C22 As String
    Public Property C23 As String
    Public Property C24 As String
    Public Property C25 As String
    Public Property C26 As String
    Public Property C27 As String
    Public Property C28 As String
    Public Property C29 As String
    Public Property C30 As String
    Public Property C31 As String
    Public Property CBOOKING_NO As String
    Public Property CBOOKING_START_TIME As String
    Public Property CBOOKING_END_TIME As String
    Public Property CTENANT_NAME As String
    Public Property CGUEST_NAME As String
    Public Property ITOTAL_PERSON As Integer
    Public Property CBOOKING_STATUS As String
    ''' <summary>
    ''' Descriptions come in the requested language, as "Confirmed" for status C under "en" and
    ''' "Dikonfirmasi" under "id".
    ''' </summary>
    Public Property CBOOKING_STATUS_DESCR As String
    Public Property CPAYMENT_STATUS As String
    Public Property CPAYMENT_STATUS_DESCR As String
End Class
