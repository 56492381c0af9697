Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer

Namespace BusinessLayer
    ''' <summary>
    ''' The CFDI types (gTipoComprobante) that the report prompts' helps list.
    ''' </summary>
    Public Class CLS_gTipoComprobante
        ''' <summary>
        ''' The book name is used three ways. CLS_MAESTRA resolves the header table from it,
        ''' InsertinBook writes into it, and GetBookStructure uses it as both book Name and template
        ''' Description.
        ''' </summary>
        Public Const m_BookName As String = "gTipoComprobante"
        ''' <summary>
        ''' Within this class, only GetBookStructure reads m_Version, copying it into the template.
        ''' </summary>
        Public Const m_Version As String = "1.0.0.0"

        ''' <summary>
        ''' Adds the CFDI types that are missing, and the default document types of the host's
        ''' book eFact_OperType.
        ''' </summary>
        Public Sub FillDefaulDataBase()
            ' Each default is checked and inserted separately. A second run adds nothing, and a
            ' run where only "Pago" exists adds the other four. If any step throws, the steps
            ' after it do not run.
            Try
                InsertDefaultRegister("Ingreso", "Ingreso")
                InsertDefaultRegister("Egreso", "Egreso")
                InsertDefaultRegister("Traslado", "Traslado")
                InsertDefaultRegister("Nomina", "Nómina")
                InsertDefaultRegister("Pago", "Pago")
                ' VerifyDefaultCFDTypes runs last, and only when all five inserts returned without
                ' an exception.
                Call New CLS_TipoComprobanteDAO().VerifyDefaultCFDTypes()
            Catch ex As Exception
                ' Only the prefixed message survives; a failure X comes out as
                ' "FillDefaulDataBase: X" with no InnerException.
                Throw New Exception(String.Format("FillDefaulDataBase: {0}", ex.Message))
            End Try
        End Sub

        ''' <summary>
        ''' Adds the CFDI type when no record has its Nombre.
        ''' </summary>
        Private Sub InsertDefaultRegister(Nombre As String, Descripcion As String)
            ' The table name is resolved on every call. It is placed in the SQL text with
            ' String.Format because a table name cannot be a parameter, while Nombre is passed as
            ' @Nombre.
            Dim TableName As String = New CLS_MAESTRA().GetHeaderTableName(m_BookName)
            Dim Data As New CoreFoundation.Common.DataLayer.CLS_BaseDataObject
            ' Only rows with NUM_DOC above zero count, and the match is on Nombre alone. A record
            ' with Nombre "Pago" and any other Descripcion already blocks the insert.
            If Data.ExecuteDatatable(String.Format("SELECT NUM_DOC FROM {0} WHERE NUM_DOC > 0 AND Nombre = @Nombre", TableName), {"@Nombre"}, {Nombre}).Rows.Count = 0 Then
                Dim FV As New List(Of CLS_FieldValues)

                FV.Add(New CLS_FieldValues("Nombre", Nombre))
                FV.Add(New CLS_FieldValues("Descripcion", Descripcion))

                Functions.InsertinBook(m_BookName, FV)
            End If
        End Sub

        Public Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
            Try
                Dim _Template_Fields As New CLS_Template_Field_Collection
                Dim _Template_Field As New CLS_Template_Fields

                ' Both fields sit at Coord_X 5 with Coord_Y 5 and 25 and TabIndex 1 and 2, so
                ' entry order follows screen order. Nombre allows 100 characters and Descripcion
                ' 255.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 5
                    .Description = "Nombre"
                    .FieldName = "Nombre"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 1
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 25
                    .Description = "Descripcion"
                    .FieldName = "Descripcion"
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

                Return _Template_Fields
            Catch ex As Exception
                ' The rethrow drops the original exception and keeps only the message with the
                ' method name in front.
                Throw New Exception(String.Format("GetTemplateFieldCollection: {0}", ex.Message))
            End Try
        End Function

        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Dim result As CLS_BookStructure = Nothing

            Try
                Dim BookInfo As New CLS_BookInfo

                BookInfo.Description = "Tipos de comprobante"
                BookInfo.IsForModule = True
                BookInfo.Name = m_BookName

                Dim template As New CLS_Template
                template.Description = m_BookName
                template.Fields = Me.GetTemplateFieldCollection
                template.Version = m_Version
                ' "Tipos de comprobante" is written both here and in BookInfo.Description, so keep
                ' the two equal. ModuleName is not set on BookInfo in this class.
                result = New CLS_BookStructure(AssemblyName, BookInfo, "Tipos de comprobante", template)

            Catch ex As Exception
                ' The original exception is kept as InnerException. If construction fails, the
                ' Return below is never reached.
                Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
            End Try
            Return result
        End Function

    End Class
End Namespace
