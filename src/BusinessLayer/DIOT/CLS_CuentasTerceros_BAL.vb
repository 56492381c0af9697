Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.DIOT
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.DIOT

Namespace BusinessLayer.DIOT
    ''' <summary>
    ''' The book gCuentasTerceros: Cuentas de terceros DIOT.
    ''' </summary>
    Public Class CLS_CuentasTerceros_BAL
        Inherits CLS_Aduana_BAL

        ''' <summary>
        ''' ReadOnly and created with this business object, so GetEntityObject and Save share this
        ''' one data-access instance for its whole lifetime.
        ''' </summary>
        Private ReadOnly DAL As New CLS_CuentasTerceros_DAL

        Public Sub New()
            ' The book name comes from the data layer's shared BookName, keeping both layers on
            ' the same book; the second argument is the title shown for it.
            MyBase.New(CLS_CuentasTerceros_DAL.BookName, "Cuentas de terceros DIOT")
        End Sub

        ''' <summary>
        ''' The columns of the .asc layout file, one under the other.
        ''' </summary>
        Public Overrides Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
            ' Builds four TEXTO fields in one column at Coord_X 5, with Coord_Y = 5 + 20 ×
            ' (TabIndex − 1), giving 5, 25, 45 and 65. Each is visible, editable, Length 100,
            ' Width 112 and SectionType "E"; a fifth field would go at TabIndex 5 and Coord_Y 85.
            Try
                ' Local to the call, so every call returns its own new collection of four fields.
                Dim _Template_Fields As New CLS_Template_Field_Collection
                Dim _Template_Field As CLS_Template_Fields

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 5
                    .Description = "NumeroCuenta"
                    .FieldName = "NumeroCuenta"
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
                    .Length = 100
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
                    .Description = "CodigoAgrupador"
                    .FieldName = "CodigoAgrupador"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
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
                    .Description = "Origen"
                    .FieldName = "Origen"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 4
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' Returned in Add order, NumeroCuenta first and Origen last, matching TabIndex 1
                ' to 4.
                Return _Template_Fields
            Catch ex As Exception
                ' Failures come back as a plain Exception with the message
                ' "GetTemplateFieldCollection: " plus the original message; the original exception
                ' is not attached.
                Throw New Exception(String.Format("GetTemplateFieldCollection: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' The DataRow-to-entity conversion belongs to the data layer; this method adds only the
        ''' "GetEntityObject: " prefix to any error message.
        ''' </summary>
        Public Function GetEntityObject(ByVal Row As DataRow) As CLS_CuentasTerceros_Info
            Try
                Return DAL.GetEntityObject(Row)
            Catch ex As Exception
                Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Updates the record when its Id is above 0, else inserts it.
        ''' </summary>
        Public Function Save(ByVal Info As CLS_CuentasTerceros_Info) As Integer
            Try
                ' An Info with Id 15 is updated; Id 0 or below is inserted. Nothing as the
                ' argument throws when Info.Id is read and is rewrapped below as a "Save: "
                ' message.
                If Info.Id > 0 Then Return DAL.Update(Info)
                Return DAL.Insert(Info)
            Catch ex As Exception
                ' Only the message text of a failed Update or Insert reaches the caller.
                Throw New Exception(String.Format("Save: {0}", ex.Message))
            End Try
        End Function

    End Class
End Namespace
