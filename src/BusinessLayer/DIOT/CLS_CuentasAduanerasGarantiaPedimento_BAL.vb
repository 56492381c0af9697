Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.DIOT

Namespace BusinessLayer.DIOT
    ''' <summary>
    ''' The book gAduana_CuentasAduanerasGarantiaPedimento: Cuentas aduaneras de garantía del pedimento (508).
    ''' </summary>
    Public Class CLS_CuentasAduanerasGarantiaPedimento_BAL
        Inherits CLS_Aduana_BAL

        Public Sub New()
            ' The literal must match the book that Save writes to through BookName. The second
            ' argument is the title text for this book.
            MyBase.New("gAduana_CuentasAduanerasGarantiaPedimento", "Cuentas aduaneras de garantía del pedimento (508)")
        End Sub

        ''' <summary>
        ''' The columns of the .asc layout file, one under the other.
        ''' </summary>
        Public Overrides Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
            Try
                ' Fifteen fields stacked at X = 5 with Y rising by 20, so the last field is at 5 +
                ' 14 * 20 = 285. TabIndex runs 1 through 15 in the same order. Each entry has
                ' length 100 and width 112.
                Dim _Template_Fields As New CLS_Template_Field_Collection
                Dim _Template_Field As CLS_Template_Fields

                ' The first four columns, Clave through SeccionAduanera, are TEXTO and take Y = 5,
                ' 25, 45 and 65.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 5
                    .Description = "Clave"
                    .FieldName = "Clave"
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
                    .Description = "Patente"
                    .FieldName = "Patente"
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
                    .Description = "Pedimento"
                    .FieldName = "Pedimento"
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
                    .Description = "SeccionAduanera"
                    .FieldName = "SeccionAduanera"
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

                ' InstitucionEmisora begins the numeric block, at Y = 85 and TabIndex 5. NUMERO
                ' fields are read with CDbl in GetEntityObject.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 85
                    .Description = "InstitucionEmisora"
                    .FieldName = "InstitucionEmisora"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 5
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' NumeroCuenta is NUMERO, so it is stored as a Double. A value such as "0012"
                ' becomes 12, and digits beyond Double precision are not kept.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 105
                    .Description = "NumeroCuenta"
                    .FieldName = "NumeroCuenta"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 6
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' FolioConstancia is TEXTO among numeric fields and is read with CStr, so its
                ' characters are kept as given.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 125
                    .Description = "FolioConstancia"
                    .FieldName = "FolioConstancia"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 7
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' FechaConstancia is the first of two FECHA columns, at Y = 145 and TabIndex 8.
                ' Both dates are read with CDate.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 145
                    .Description = "FechaConstancia"
                    .FieldName = "FechaConstancia"
                    .FieldType = "FECHA"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 8
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' TipoCuenta through TitulosAsignados are six consecutive NUMERO columns, TabIndex
                ' 9 to 14 and Y = 165 to 265.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 165
                    .Description = "TipoCuenta"
                    .FieldName = "TipoCuenta"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 9
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 185
                    .Description = "ClaveGarantia"
                    .FieldName = "ClaveGarantia"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 10
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 205
                    .Description = "ValorUnitarioTitulo"
                    .FieldName = "ValorUnitarioTitulo"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 11
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 225
                    .Description = "TotalGarantia"
                    .FieldName = "TotalGarantia"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 12
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 245
                    .Description = "CantidadUnidades"
                    .FieldName = "CantidadUnidades"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 13
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 265
                    .Description = "TitulosAsignados"
                    .FieldName = "TitulosAsignados"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 14
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' FechaPagoReal closes the layout at Y = 285 and TabIndex 15.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 285
                    .Description = "FechaPagoReal"
                    .FieldName = "FechaPagoReal"
                    .FieldType = "FECHA"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 15
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' A column added to this layout also needs matching lines in GetEntityObject and
                ' Save; nothing here links the three lists.
                Return _Template_Fields
            Catch ex As Exception
                ' Only the message survives, prefixed with the method name. There is no inner
                ' exception, so the original type and stack trace are not passed on.
                Throw New Exception(String.Format("GetTemplateFieldCollection: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Fills the entity from a row of the layout table; a missing or blank value keeps its default.
        ''' </summary>
        Public Function GetEntityObject(ByVal Row As DataRow) As CLS_CuentasAduanerasGarantiaPedimento_Info
            Try
                ' Id is not read from the row, so a returned entity has its default Id and Save
                ' inserts it, unless the caller sets Id first.
                Dim Info As New CLS_CuentasAduanerasGarantiaPedimento_Info
                With Info
                    ' TEXTO columns are read with CStr. The column name comes from FieldNames, so
                    ' it must match the name in the row's table.
                    If HasValue(Row, CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.Clave) Then .Clave = CStr(Row(CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.Clave))
                    If HasValue(Row, CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.Patente) Then .Patente = CStr(Row(CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.Patente))
                    If HasValue(Row, CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.Pedimento) Then .Pedimento = CStr(Row(CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.Pedimento))
                    If HasValue(Row, CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.SeccionAduanera) Then .SeccionAduanera = CStr(Row(CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.SeccionAduanera))
                    ' CDbl parses strings with the current culture. A value it cannot parse throws
                    ' and ends the whole row, which is rethrown with the "GetEntityObject:"
                    ' prefix.
                    If HasValue(Row, CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.InstitucionEmisora) Then .InstitucionEmisora = CDbl(Row(CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.InstitucionEmisora))
                    ' The account number passes through CDbl, so leading zeros in the row value
                    ' are not kept in the entity.
                    If HasValue(Row, CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.NumeroCuenta) Then .NumeroCuenta = CDbl(Row(CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.NumeroCuenta))
                    ' FolioConstancia is the only text field after SeccionAduanera and is read
                    ' with CStr, unlike the numeric fields around it.
                    If HasValue(Row, CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.FolioConstancia) Then .FolioConstancia = CStr(Row(CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.FolioConstancia))
                    ' CDate parses strings with the current culture, so the date text in the row
                    ' must follow that culture's format.
                    If HasValue(Row, CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.FechaConstancia) Then .FechaConstancia = CDate(Row(CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.FechaConstancia))
                    If HasValue(Row, CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.TipoCuenta) Then .TipoCuenta = CDbl(Row(CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.TipoCuenta))
                    If HasValue(Row, CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.ClaveGarantia) Then .ClaveGarantia = CDbl(Row(CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.ClaveGarantia))
                    ' ValorUnitarioTitulo and TotalGarantia are each read independently. Nothing
                    ' here checks that one is consistent with the other or with CantidadUnidades.
                    If HasValue(Row, CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.ValorUnitarioTitulo) Then .ValorUnitarioTitulo = CDbl(Row(CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.ValorUnitarioTitulo))
                    If HasValue(Row, CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.TotalGarantia) Then .TotalGarantia = CDbl(Row(CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.TotalGarantia))
                    If HasValue(Row, CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.CantidadUnidades) Then .CantidadUnidades = CDbl(Row(CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.CantidadUnidades))
                    If HasValue(Row, CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.TitulosAsignados) Then .TitulosAsignados = CDbl(Row(CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.TitulosAsignados))
                    ' FechaPagoReal is the second date and uses the same CDate conversion as
                    ' FechaConstancia.
                    If HasValue(Row, CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.FechaPagoReal) Then .FechaPagoReal = CDate(Row(CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.FechaPagoReal))
                End With
                ' Fields whose column was skipped keep whatever value the Info constructor gives
                ' them.
                Return Info
            Catch ex As Exception
                ' One failed conversion discards the whole entity; no partly filled object is
                ' returned.
                Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Updates the record when its Id is above 0, else inserts it; returns the rows changed or its NUM_DOC.
        ''' </summary>
        Public Function Save(ByVal Info As CLS_CuentasAduanerasGarantiaPedimento_Info) As Integer
            Try
                ' Pairs each column name with its entity value, in the same order as the layout.
                Dim FieldValues As New List(Of CLS_FieldValues)
                With Info
                    ' All fifteen pairs are always added, so fields left at their defaults are
                    ' sent to the book as well.
                    FieldValues.Add(New CLS_FieldValues(CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.Clave, .Clave))
                    FieldValues.Add(New CLS_FieldValues(CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.Patente, .Patente))
                    FieldValues.Add(New CLS_FieldValues(CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.Pedimento, .Pedimento))
                    FieldValues.Add(New CLS_FieldValues(CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.SeccionAduanera, .SeccionAduanera))
                    FieldValues.Add(New CLS_FieldValues(CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.InstitucionEmisora, .InstitucionEmisora))
                    FieldValues.Add(New CLS_FieldValues(CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.NumeroCuenta, .NumeroCuenta))
                    FieldValues.Add(New CLS_FieldValues(CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.FolioConstancia, .FolioConstancia))
                    ' FechaConstancia is passed as the entity's date value; its formatting for
                    ' storage is left to the book call.
                    FieldValues.Add(New CLS_FieldValues(CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.FechaConstancia, .FechaConstancia))
                    FieldValues.Add(New CLS_FieldValues(CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.TipoCuenta, .TipoCuenta))
                    FieldValues.Add(New CLS_FieldValues(CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.ClaveGarantia, .ClaveGarantia))
                    FieldValues.Add(New CLS_FieldValues(CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.ValorUnitarioTitulo, .ValorUnitarioTitulo))
                    FieldValues.Add(New CLS_FieldValues(CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.TotalGarantia, .TotalGarantia))
                    FieldValues.Add(New CLS_FieldValues(CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.CantidadUnidades, .CantidadUnidades))
                    FieldValues.Add(New CLS_FieldValues(CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.TitulosAsignados, .TitulosAsignados))
                    ' FechaPagoReal is the last of the fifteen pairs, matching TabIndex 15 in the
                    ' layout.
                    FieldValues.Add(New CLS_FieldValues(CLS_CuentasAduanerasGarantiaPedimento_Info.FieldNames.FechaPagoReal, .FechaPagoReal))
                End With
                ' For example, Id = 12 updates record 12, while Id = 0 or a negative Id falls
                ' through to the insert below.
                If Info.Id > 0 Then Return Functions.UpdateinBook(BookName, FieldValues, Nothing, Info.Id)
                ' Inserts into the book named by BookName, which is not declared in this class.
                Return Functions.InsertinBook(BookName, FieldValues)
            Catch ex As Exception
                ' Errors from the book calls reach the caller only as a message with the "Save:"
                ' prefix.
                Throw New Exception(String.Format("Save: {0}", ex.Message))
            End Try
        End Function

    End Class
End Namespace
