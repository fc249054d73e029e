''' <summary>
''' Holds the property and language ids that getFacilityList takes.
''' </summary>
<Serializable()>
Public Class BFM00300DTO
    Public Property CPROPERTY_ID As String
    Public Property CLANG_ID As String
End Class
