''' <summary>
''' One row of the property combo: a property id and name.
''' </summary>
<Serializable()>
Public Class ComboBoxDTO
    Public Property CPROPERTY_ID As String
    Public Property CPROPERTY_NAME As String
End Class
