' Carries one facility-and-venue record between layers as a serializable object derived from
' R_DTOBase, holding keys, opening hours, weekday open flags, booking limits and audit fields.
' Every member is an auto-implemented property with no logic, so any checking or pairing of values
' is left to the code that fills or reads it.
Imports R_BackEnd

<Serializable()>
Public Class BFM00303DTO
    Inherits R_DTOBase
    Public Property CCOMPANY_ID As String
    Public Property CUSER_ID As String
    Public Property CLANG_ID As String
    Public Property CFACILITY_CODE As String
    Public Property CFACILITY_NAME As String
    Public Property CPROPERTY_ID As String
    Public Property CVENUE_CODE As String
    Public Property CVENUE_NAME As String
    ''' <summary>
    ''' Opening and closing hours are plain strings rather than times, so their format is whatever
    ''' the filling code or database supplies.
    ''' </summary>
    Public Property CWEEKDAYS_OPEN_HOUR As String
    Public Property CWEEKDAYS_CLOSE_HOUR As String
    Public Property IINTERVAL_HOUR As Integer
    Public Property COPEN_HOUR_APPLIES_ON As String
    Public Property LWEEKEND As Boolean
    Public Property CWEEKEND_OPEN_HOUR As String
    Public Property CWEEKEND_CLOSE_HOUR As String
    Public Property LOPEN_MONDAY As Boolean
    Public Property LOPEN_TUESDAY As Boolean
    Public Property LOPEN_WEDNESDAY As Boolean
    Public Property LOPEN_THURSDAY As Boolean
    Public Property LOPEN_FRIDAY As Boolean
    Public Property LOPEN_SATURDAY As Boolean
    Public Property LOPEN_SUNDAY As Boolean
    Public Property LMAX_PERSON As Boolean
    Public Property NMAX_PERSON_BOOKING As Decimal
    Public Property IGENERATE_SLOT As Integer
    ''' <summary>
    ''' This generation date is a String, while the audit dates below are Date values.
    ''' </summary>
    Public Property CLAST_GENERATE_DATE As String
    Public Property LACTIVE As Boolean
    Public Property CUPDATE_BY As String
    Public Property DUPDATE_DATE As Date
    Public Property CCREATE_BY As String
    Public Property DCREATE_DATE As Date
    Public Property LMIN_BOOKING As Boolean
    Public Property NMIN_BOOKING_DAY As Decimal
    Public Property LMAX_BOOKING As Boolean
    Public Property NMAX_BOOKING_DAY As Decimal
    Public Property LRE_BOOKING As Boolean
    Public Property NRE_BOOKING_DAY As Decimal
    Public Property LMAX_SLOT_TIME_FREE_BOOK As Boolean
    Public Property IMAX_SLOT_TIME_FREE_BOOK As Integer
    Public Property LMAX_FREE_BOOK_EACH_TENANT As Boolean
    Public Property IMAX_FREE_BOOK_EACH_TENANT As Integer
    Public Property LSEQ_BOOKING_TIME As Boolean

End Class
