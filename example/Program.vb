''' <summary>
''' Plays the service layer: creates the business object that has the method, fills the method's DTO
''' from FIELD=value pairs, calls it and prints each returned row's filled fields, a line a row.
''' Usage: &lt;method&gt; [FIELD=value ...]; for R_SaveEntity also MODE=Add|Edit and IMAGE=&lt;file&gt; (repeatable).
''' </summary>
Module Program

    Function Main(args As String()) As Integer
        Try
            If args.Length = 0 Then Throw New ArgumentException("usage: <method> [FIELD=value ...]")
            ' BFM00305CLS first: BFM00304CLS's R_GetRecord and R_SaveEntity are empty.
            Dim loType = {GetType(BFM00305CLS), GetType(BFM00304CLS)}.FirstOrDefault(Function(t) t.GetMethod(args(0)) IsNot Nothing)
            If loType Is Nothing Then Throw New ArgumentException("no such method: " & args(0))
            Dim loMethod = loType.GetMethod(args(0))
            Dim loDto = Activator.CreateInstance(loMethod.GetParameters()(0).ParameterType)
            Dim loArgs As New List(Of Object) From {loDto}

            For Each lcPair In args.Skip(1)
                Dim lcName = lcPair.Split("="c)(0)
                Dim lcValue = lcPair.Substring(Math.Min(lcPair.Length, lcName.Length + 1))
                If lcName.ToUpper() = "MODE" Then
                    loArgs.Add([Enum].Parse(GetType(R_Common.eCRUDMode), lcValue & "Mode", True))
                ElseIf lcName.ToUpper() = "IMAGE" Then
                    Dim loEntity = CType(loDto, BFM00305DTO)
                    If loEntity.ORULE_IMAGES Is Nothing Then loEntity.ORULE_IMAGES = New List(Of BFM00300ImageDTO)
                    loEntity.ORULE_IMAGES.Add(New BFM00300ImageDTO With {.CIMAGE_ID = Path.GetFileNameWithoutExtension(lcValue),
                        .CFILE_EXTENSION = Path.GetExtension(lcValue), .ORULES_IMAGE = File.ReadAllBytes(lcValue)})
                Else
                    Dim loProperty = loDto.GetType().GetProperty(lcName, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                    If loProperty Is Nothing Then Throw New ArgumentException("no such field: " & lcName)
                    loProperty.SetValue(loDto, Convert.ChangeType(lcValue, loProperty.PropertyType))
                End If
            Next

            If loArgs.Count < loMethod.GetParameters().Length Then Throw New ArgumentException("MODE=Add|Edit is missing")
            Dim loResult = loMethod.Invoke(Activator.CreateInstance(loType), loArgs.ToArray())
            If loMethod.ReturnType Is GetType(Void) Then
                Console.WriteLine("Saved.")
            ElseIf TypeOf loResult Is IList Then
                For Each loRow In CType(loResult, IList)
                    PrintRow(loRow, "")
                Next
                Console.WriteLine(CType(loResult, IList).Count & " row(s)")
            ElseIf loResult Is Nothing OrElse TypeOf loResult Is Boolean Then
                Console.WriteLine(If(loResult, "Nothing"))
            Else
                PrintRow(loResult, "")
            End If
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(If(TypeOf ex Is TargetInvocationException, ex.InnerException, ex).Message)
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Prints the row's fields that are set: not Nothing and not a value type's default (an
    ''' Integer total left at zero cannot be told from one never filled). Lists follow, indented.
    ''' </summary>
    Private Sub PrintRow(poRow As Object, pcIndent As String)
        Dim loFields As New List(Of String)
        Dim loLists As New List(Of IList)
        For Each loProperty In poRow.GetType().GetProperties()
            Dim loValue = loProperty.GetValue(poRow)
            If loValue Is Nothing OrElse (loValue.GetType().IsValueType AndAlso loValue.Equals(Activator.CreateInstance(loValue.GetType()))) Then
                Continue For
            ElseIf TypeOf loValue Is Byte() Then
                loFields.Add($"{loProperty.Name}=<{CType(loValue, Byte()).Length} bytes>")
            ElseIf TypeOf loValue Is IList Then
                loLists.Add(CType(loValue, IList))
            Else
                loFields.Add($"{loProperty.Name}={loValue}")
            End If
        Next
        Console.WriteLine(pcIndent & String.Join("  ", loFields))
        For Each loItem In loLists.SelectMany(Function(l) l.Cast(Of Object)())
            PrintRow(loItem, pcIndent & "    ")
        Next
    End Sub

End Module
