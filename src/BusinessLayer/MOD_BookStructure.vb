Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects

Namespace BusinessLayer
    ''' <summary>
    ''' Builds the book structures of the module's small books.
    ''' </summary>
    Friend Module MOD_BookStructure

        Friend Function NewBookStructure(AssemblyName As String, BookName As String, Description As String, Version As String, Fields As CLS_Template_Field_Collection) As CLS_BookStructure
            Try
                Dim BookInfo As New CLS_BookInfo With {.Name = BookName, .Description = Description, .IsForModule = True}
                Dim Template As New CLS_Template With {.Description = BookName, .Fields = Fields, .Version = Version}
                Return New CLS_BookStructure(AssemblyName, BookInfo, Description, Template)
            Catch ex As Exception
                Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
            End Try
        End Function

        ''' <summary>
        ''' Adds one header field per "Name:TYPE:Length" to Fields, one under the other.
        ''' </summary>
        Friend Function AddFields(Fields As CLS_Template_Field_Collection, ParamArray Specs() As String) As CLS_Template_Field_Collection
            For i As Integer = 0 To Specs.Length - 1
                Dim Spec() As String = Specs(i).Split(":"c)
                Fields.Add(New CLS_Template_Fields With {.FieldName = Spec(0), .Description = Spec(0), .FieldType = Spec(1), .Length = CInt(Spec(2)),
                           .SectionType = "E", .Coord_X = 5, .Coord_Y = 5 + 20 * i, .TabIndex = i + 1, .Width = 112})
            Next
            Return Fields
        End Function

    End Module
End Namespace
