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

        ''' <summary>
        ''' One header field per column of an Info class (its FieldNames constants, else its scalar properties)
        ''' but NUM_DOC and Id, typed after the property of that name: NUMERO, FECHA, SINO or TEXTO.
        ''' </summary>
        Friend Function InfoFields(InfoType As Type) As CLS_Template_Field_Collection
            Dim Spec = Function(t As Type) If({GetType(Integer), GetType(Long), GetType(Double), GetType(Decimal), GetType(Single)}.Contains(t), "NUMERO",
                If(t Is GetType(Date), "FECHA", If(t Is GetType(Boolean), "SINO", "TEXTO")))
            Dim Names As Type = If(InfoType.GetNestedType("FieldNames", Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic),
                                   InfoType.GetNestedType("FieldName", Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic))
            Dim Columns As IEnumerable(Of KeyValuePair(Of String, Type)) = If(Names IsNot Nothing,
                Names.GetFields.Where(Function(f) f.IsLiteral).Select(Function(f) New KeyValuePair(Of String, Type)(CStr(f.GetValue(Nothing)), If(InfoType.GetProperty(f.Name)?.PropertyType, GetType(String)))),
                InfoType.GetProperties.Where(Function(p) p.CanWrite AndAlso (p.PropertyType.IsPrimitive OrElse {GetType(String), GetType(Date), GetType(Decimal)}.Contains(p.PropertyType))).
                    Select(Function(p) New KeyValuePair(Of String, Type)(p.Name, p.PropertyType)))
            Return AddFields(New CLS_Template_Field_Collection, Columns.Where(Function(c) Not {"ID", "NUM_DOC"}.Contains(c.Key.ToUpper)).
                Select(Function(c) $"{c.Key}:{Spec(c.Value)}:255").Distinct(StringComparer.OrdinalIgnoreCase).ToArray)
        End Function

    End Module
End Namespace
