' Stand-in for the framework's R_StorageCommon assembly: only the members this module calls.
Namespace R_StorageCommon

    Public Enum R_EStorageType
        Database
        CloudStorage
    End Enum

    Public Enum R_EProviderForCloudStorage
        Azure
        GCS
    End Enum

    Public Class R_BusinessKeyParameter
        Public Property CCOMPANY_ID As String
        Public Property CDATA_TYPE As String
        Public Property CKEY01 As String
        Public Property CKEY02 As String
        Public Property CKEY03 As String
        Public Property CKEY04 As String
        Public Property CKEY05 As String
        Public Property CKEY06 As String
        Public Property CKEY07 As String
        Public Property CKEY08 As String
        Public Property CKEY09 As String
        Public Property CKEY10 As String
    End Class

    Public Class R_AddParameter
        Public Property UserId As String
        Public Property StorageType As R_EStorageType
        Public Property ProviderCloudStorage As R_EProviderForCloudStorage
        Public ReadOnly Property BusinessKeyParameter As New R_BusinessKeyParameter
        Public Property UploadData As Byte()
        Public Property FileName As String
        Public Property FileExtension As String
    End Class

    Public Class R_DeleteParameter
        Public Property StorageId As String
        Public Property UserId As String
    End Class

    Public Class R_SaveResult
        Public Property StorageId As String
    End Class

End Namespace
