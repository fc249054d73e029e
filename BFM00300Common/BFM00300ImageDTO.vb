''' <summary>
''' One rule image: id, content bytes, storage id, extension like ".png".
''' </summary>
<Serializable()>
Public Class BFM00300ImageDTO
    Public Property CIMAGE_ID As String
    Public Property ORULES_IMAGE As Byte()
    Public Property CSTORAGE_ID As String
    Public Property CFILE_EXTENSION As String
End Class
