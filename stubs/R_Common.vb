' Stand-in for the framework's R_Common assembly: only the members this module calls.
Namespace R_Common

    Public Enum eCRUDMode
        AddMode
        EditMode
    End Enum

    ''' <summary>
    ''' Collects errors so they can be thrown together, with all their messages, once the work is done.
    ''' </summary>
    <Serializable()>
    Public Class R_Exception
        Inherits Exception

        Private ReadOnly loErrors As New List(Of Exception)

        Public Sub Add(poException As Exception)
            loErrors.Add(poException)
        End Sub

        Public ReadOnly Property HasError As Boolean
            Get
                Return loErrors.Count > 0
            End Get
        End Property

        Public Overrides ReadOnly Property Message As String
            Get
                Return String.Join(Environment.NewLine, loErrors.Select(Function(e) e.Message))
            End Get
        End Property

        Public Sub ThrowExceptionIfErrors()
            If HasError Then
                Throw Me
            End If
        End Sub
    End Class

End Namespace
