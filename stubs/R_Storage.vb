' Stand-in for the framework's R_Storage assembly. It keeps files in the folder that the environment
' variable named by the caller holds, in a subfolder per store (Database, Azure, GCS); it does not
' reach any cloud store.
Imports System.IO
Imports R_StorageCommon

Namespace R_Storage

    Public Class R_StorageUtility

        Private Shared Function Root(pcConnectionName As String) As String
            Return Environment.GetEnvironmentVariable(pcConnectionName)
        End Function

        Public Shared Function AddFile(poParameter As R_AddParameter, pcConnectionName As String) As R_SaveResult
            Dim lcStore As String = If(poParameter.StorageType = R_EStorageType.Database, "Database", poParameter.ProviderCloudStorage.ToString())
            Dim lcFolder As String = Path.Combine(Root(pcConnectionName), lcStore)
            Dim loResult As New R_SaveResult With {.StorageId = Guid.NewGuid().ToString("N")}

            Directory.CreateDirectory(lcFolder)
            File.WriteAllBytes(Path.Combine(lcFolder, loResult.StorageId &
                If(String.IsNullOrEmpty(poParameter.FileExtension), "", "." & poParameter.FileExtension)),
                If(poParameter.UploadData, Array.Empty(Of Byte)()))
            Return loResult
        End Function

        Public Shared Sub DeleteFile(poParameter As R_DeleteParameter, pcConnectionName As String)
            For Each lcFile In Directory.GetFiles(Root(pcConnectionName), poParameter.StorageId & "*", SearchOption.AllDirectories)
                If Path.GetFileNameWithoutExtension(lcFile) = poParameter.StorageId Then
                    File.Delete(lcFile)
                End If
            Next
        End Sub
    End Class

End Namespace
