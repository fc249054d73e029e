''' <summary>
''' Referenced by the save so that the module's resources assembly is loaded with it.
''' </summary>
Public Class Resources_Dummy_Class
End Class
