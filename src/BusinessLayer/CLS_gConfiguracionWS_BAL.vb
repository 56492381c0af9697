Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer

Namespace BusinessLayer
    ''' <summary>
    ''' The settings of the stamping web service (gConfiguracionWS).
    ''' </summary>
    Public Class CLS_gConfiguracionWS_BAL
        ''' <summary>
        ''' Besides naming the book and template, this constant is also the key for the header-table
        ''' lookup and for the insert in InsertDefaultRegisters.
        ''' </summary>
        Public Const m_BookName As String = "gConfiguracionWS"
        Public Const m_Version As String = "1.0.0.0"

        ''' <summary>
        ''' Adds the one empty configuration record when there is none.
        ''' </summary>
        Public Sub InsertDefaultRegisters()
            Try
                ' The physical header table is resolved from the book name through CLS_MAESTRA, so
                ' the query follows whatever table the book maps to.
                Dim TableName As String = New CLS_MAESTRA().GetHeaderTableName(m_BookName)
                Dim Data As New CoreFoundation.Common.DataLayer.CLS_BaseDataObject
                ' The table name is formatted into the SQL text, while UserName goes in as the
                ' @UserName parameter. Only rows with NUM_DOC > 0 and the same empty UserName as
                ' the insert below count. Rows with any other UserName leave the count at 0 and
                ' lead to an insert.
                If Data.ExecuteDatatable(String.Format("SELECT NUM_DOC FROM {0} WHERE NUM_DOC > 0 AND UserName = @UserName", TableName), {"@UserName"}, {""}).Rows.Count = 0 Then
                    Dim FV As New List(Of CLS_FieldValues)
                    ' This is the same UserName value the check above queries for. Once the check
                    ' finds the inserted record, later calls add nothing.
                    FV.Add(New CLS_FieldValues("UserName", ""))
                    ' Inserts through the book layer by book name and sets only UserName. Every
                    ' other field is left to InsertinBook.
                    Functions.InsertinBook(m_BookName, FV)
                End If
            Catch ex As Exception
                ' Any failure in the lookup, query or insert is rethrown with the method name and
                ' the original message only.
                Throw New Exception(String.Format("InsertDefaultRegisters: {0}", ex.Message))
            End Try
        End Sub

        ''' <summary>
        ''' Builds five TEXTO fields of length 255 in one column. Y steps by 20 from 5, so wsOption,
        ''' the fifth, sits at 85, and TabIndex runs 1 to 5 in Add order.
        ''' </summary>
        Public Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
            Try
                Dim _Template_Fields As New CLS_Template_Field_Collection
                Dim _Template_Field As New CLS_Template_Fields

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 5
                    .Description = "UserName"
                    .FieldName = "UserName"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 255
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 1
                    .Width = 112
                End With
                ' The collection order follows Add order, which is also the tab order here.
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 25
                    .Description = "Password"
                    .FieldName = "Password"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 255
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 2
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 45
                    .Description = "URL"
                    .FieldName = "URL"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 255
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 3
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 65
                    .Description = "wsSing"
                    .FieldName = "wsSing"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 255
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 4
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 85
                    .Description = "wsOption"
                    .FieldName = "wsOption"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 255
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 5
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                Return _Template_Fields
            Catch ex As Exception
                ' Only the method name and the original message survive in the rethrown exception.
                Throw New Exception(String.Format("GetTemplateFieldCollection: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Combines a CLS_BookInfo and a CLS_Template, both named by m_BookName, into a
        ''' CLS_BookStructure for the given assembly.
        ''' </summary>
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Dim result As CLS_BookStructure = Nothing

            Try
                Dim BookInfo As New CLS_BookInfo

                BookInfo.Description = "Configuración del servicio de timbrado"
                BookInfo.IsForModule = True
                BookInfo.Name = m_BookName

                Dim template As New CLS_Template
                template.Description = m_BookName
                template.Fields = Me.GetTemplateFieldCollection
                template.Version = m_Version
                ' The description literal repeats BookInfo.Description as a separate string.
                result = New CLS_BookStructure(AssemblyName, BookInfo, "Configuración del servicio de timbrado", template)

            Catch ex As Exception
                ' Keeps the original exception as InnerException.
                Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
            End Try
            Return result
        End Function

    End Class
End Namespace
