' Manages field-mapping definitions for imports: it passes lookups, saves and deletes to a
' data-access object, loads a CSV of mappings into header records with detail lists, and describes
' the book template that holds them. ImportarCSV sends the resource text to
' ImportarCSVsABookDeEquivalencias. That method parses it with LeerCSVaDT and clears the stored
' mappings of each product found in the file. It then saves one header per distinct
' Producto/BookOrigen/BookDestino combination, with its detail rows, through Save.
' GetBookStructure wraps the field list built by GetTemplateFieldCollection.
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.Importacion
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.Importacion
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Namespace BusinessLayer.Importacion
Public Class CLS_FieldsImport_BAL

    Public Const Version As String = "1.0.0.0"
    Public Const BookName As String = "gFieldsImport"

    ''' <summary>
    ''' Created in the constructor and used for all data access; the ConnectionString property reads
    ''' and writes this object directly, so the class keeps no copy of its own.
    ''' </summary>
    Private FieldsImportDAL As CLS_FieldsImport_DAL

    Public Property ConnectionString As String
        Get
            Return Me.FieldsImportDAL.ConnectionString
        End Get
        Set(ByVal value As String)
            Me.FieldsImportDAL.ConnectionString = value
        End Set
    End Property

    Public Sub New(Optional ByVal ConnectionString As String = "")
        Me.FieldsImportDAL = New CLS_FieldsImport_DAL(ConnectionString)
    End Sub

    Public Function GetEntityObject(ByVal Id As Integer) As CLS_FieldsImport_Info
        Try
            Return Me.FieldsImportDAL.GetEntityObject(Id)
        Catch ex As Exception
            ' Callers get a plain Exception carrying only the original message; the original
            ' exception type and stack trace are not kept.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The DAL result is returned as is; a Nothing argument skips the DAL and falls through to
    ''' return 0.
    ''' </summary>
    Public Function Save(ByVal FieldsImportInfo As CLS_FieldsImport_Info) As Integer
        Try
            If FieldsImportInfo IsNot Nothing Then
                ' An ID of 0 marks a record not yet stored, so it is inserted; any other ID
                ' updates the existing record.
                If FieldsImportInfo.ID = 0 Then
                    Return Me.FieldsImportDAL.Insert(FieldsImportInfo)
                Else
                    Return Me.FieldsImportDAL.Update(FieldsImportInfo)
                End If
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return 0
    End Function

    Public Function DeleteHeaderTable(ByVal Id As Integer) As Integer
        Return Me.FieldsImportDAL.DeleteHeaderTable(Id)
    End Function

    Public Function DeleteDetailTable(ByVal Id As Integer) As Integer
        Return Me.FieldsImportDAL.DeleteDetailTable(Id)
    End Function

    Public Function GetFieldsByProduct(ByVal productName As String) As List(Of CLS_FieldsImport_Info)
        Return Me.FieldsImportDAL.GetFieldsByProduct(productName)
    End Function

    ''' <summary>
    ''' Turns raw CSV text into a DataTable whose column names come from the first line and whose
    ''' columns all hold strings.
    ''' </summary>
    Private Function LeerCSVaDT(ByVal FileContent As String) As Data.DataTable
        Dim Registros() As String
        Dim i As Integer

        Try

            Dim Equivalencias As New Data.DataTable("Equivalencias")

            ' Carriage returns are removed first so CRLF and LF files both split cleanly on line
            ' feeds alone.
            Registros = FileContent.Replace(ControlChars.Cr, String.Empty).Split(Chr(10))

            Dim Columnas() As String = Registros(0).Split(",")

            For Each Columna As String In Columnas
                Equivalencias.Columns.Add(New Data.DataColumn With {.ColumnName = Columna, .DataType = GetType(String)})
            Next

            ' The loop stops at Length - 2, so the last split element is never read. For
            ' "h\na\nb\n" the split gives four elements, and only rows 1 and 2 ("a", "b") are
            ' loaded, skipping the empty tail after the final newline.
            For i = 1 To Registros.Length - 2
                Dim Valores() As String = Registros(i).Split(",")
                Dim newRow As Data.DataRow = Equivalencias.NewRow

                ' Values are copied by position into exactly seven columns; a row with fewer than
                ' seven comma-separated values throws and is reported through the catch below.
                newRow.Item(0) = Valores(0)
                newRow.Item(1) = Valores(1)
                newRow.Item(2) = Valores(2)
                newRow.Item(3) = Valores(3)
                newRow.Item(4) = Valores(4)
                newRow.Item(5) = Valores(5)
                newRow.Item(6) = Valores(6)

                Equivalencias.Rows.Add(newRow)
            Next

            Return Equivalencias

        Catch ex As Exception
            ' i is the record index being parsed when the error occurred; it is still 0 if the
            ' failure happens before the loop, for example when the content has no header columns.
            Throw New Exception(String.Format("Error En El Indice {0}", i))
        End Try

    End Function

    ''' <summary>
    ''' The importer reads columns by name, so the CSV header must contain Producto, BookOrigen,
    ''' BookDestino, CampoOrigen, CampoDestino, TipoCampo and Parametro.
    ''' </summary>
    Private Sub ImportarCSVsABookDeEquivalencias(ByVal File As String)
        Try
            Dim fieldsImportInfo As CLS_FieldsImport_Info
            Dim fieldsImportDetailInfo As CLS_FieldsImportDetail_Info
            Dim bookMAESTRA As New CLS_MAESTRA

            Dim dtEquivalencias As Data.DataTable = LeerCSVaDT(File)
            ' ToTable with distinct = True yields one row per product, which drives the clean-up
            ' pass.
            Dim dvProducts As Data.DataTable = dtEquivalencias.DefaultView.ToTable(True, "Producto")
            ' Distinct triples of product, origin and destination book; each triple becomes one
            ' saved header.
            Dim dvEquivalencias As Data.DataTable = dtEquivalencias.DefaultView.ToTable(True, "Producto", "BookOrigen", "BookDestino")
            Dim lstFieldsImportCollection As List(Of CLS_FieldsImport_Info)

            ' Existing mappings of every product present in the file are deleted before inserting,
            ' so a re-import replaces those products instead of duplicating them; products absent
            ' from the file keep their records.
            If dvProducts IsNot Nothing AndAlso dvProducts.Rows.Count > 0 Then
                For Each drMapping As Data.DataRow In dvProducts.Rows
                    lstFieldsImportCollection = GetFieldsByProduct(drMapping("Producto").ToString())
                    If lstFieldsImportCollection IsNot Nothing AndAlso lstFieldsImportCollection.Count > 0 Then
                        For Each detailMapping As CLS_FieldsImport_Info In lstFieldsImportCollection
                            DeleteHeaderTable(detailMapping.ID)
                            DeleteDetailTable(detailMapping.ID)
                        Next
                    End If
                Next
            End If

            ' The loop runs over the distinct triples, not the raw rows, so repeated field lines
            ' of one combination collapse into a single header.
            For i As Integer = 0 To dvEquivalencias.Rows.Count - 1
                Dim drEquivalencia As Data.DataRow = dvEquivalencias.Rows(i)

                fieldsImportInfo = New CLS_FieldsImport_Info

                fieldsImportInfo.Producto = drEquivalencia("Producto").ToString
                fieldsImportInfo.BookOrigen = drEquivalencia("BookOrigen").ToString
                fieldsImportInfo.BookDestino = drEquivalencia("BookDestino").ToString

                ' Campo que utilizaremos para saber si es tabla de cabecera o de detalle
                ' y asignar el nombre fisico correctamente
                If drEquivalencia("BookOrigen").ToString.ToUpper.Contains("DET") Then
                    ' The check is case-insensitive and matches "DET" anywhere in the origin book
                    ' name.
                    fieldsImportInfo.BookDestinoInterno = bookMAESTRA.GetDetailTableName(drEquivalencia("BookDestino").ToString)
                Else
                    fieldsImportInfo.BookDestinoInterno = bookMAESTRA.GetHeaderTableName(drEquivalencia("BookDestino").ToString)
                End If

                ' The filter below doubles single quotes in each value so that names containing
                ' apostrophes still form a valid DataTable.Select expression.
                fieldsImportInfo.Detalle = New List(Of CLS_FieldsImportDetail_Info)

                ' Details are picked by Producto, BookOrigen and BookDestino together, so each
                ' header gets only the rows of its own combination.
                For Each drMappingDetail As Data.DataRow In dtEquivalencias.Select(String.Format("Producto = '{0}' AND BookOrigen = '{1}' AND BookDestino = '{2}'", drEquivalencia("Producto").ToString.Replace("'", "''"), drEquivalencia("BookOrigen").ToString.Replace("'", "''"), drEquivalencia("BookDestino").ToString.Replace("'", "''")))
                    fieldsImportDetailInfo = New CLS_FieldsImportDetail_Info

                    fieldsImportDetailInfo.CampoOrigen = drMappingDetail("CampoOrigen").ToString
                    fieldsImportDetailInfo.CampoDestino = drMappingDetail("CampoDestino").ToString
                    fieldsImportDetailInfo.TipoCampo = drMappingDetail("TipoCampo").ToString
                    fieldsImportDetailInfo.Parametro = drMappingDetail("Parametro").ToString

                    fieldsImportInfo.Detalle.Add(fieldsImportDetailInfo)
                Next

                ' The new header has ID 0, so Save takes the insert path; the returned value is
                ' not used.
                Me.Save(fieldsImportInfo)
            Next

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub


    Public Sub ImportarCSV()
        ' The mapping CSV comes from an embedded string resource, not from a file path supplied by
        ' the caller.
        ImportarCSVsABookDeEquivalencias(My.Resources.EquivalenciasGuardata)
    End Sub


    ''' <summary>
    ''' Builds the book descriptor from the class constants, with its template fields taken from
    ''' GetTemplateFieldCollection; any failure is rethrown with the method name prefixed to the
    ''' message.
    ''' </summary>
    Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
        Try

            Dim BookInfo As New CLS_BookInfo

            BookInfo.Description = "Campos necesarios para el proceso de importacion"
            BookInfo.IsForModule = True
            BookInfo.Name = CLS_FieldsImport_BAL.BookName

            Dim template As New CLS_Template(CLS_FieldsImport_BAL.BookName)
            template.Description = CLS_FieldsImport_BAL.BookName
            template.Fields = Me.GetTemplateFieldCollection
            template.Version = CLS_FieldsImport_BAL.Version

            Return New CLS_BookStructure(AssemblyName, BookInfo, "Campos necesarios para el proceso de importacion", template)
        Catch ex As Exception
            Throw New Exception(String.Format("GetBookStructure:  {0}", ex.Message))
        End Try
    End Function
    ' define los campos del template

    Public Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
        ' Each string is a comma-separated spec: X, Y, field name, description, type, width,
        ' length, mandatory, base field, hidden, multiline, read-only, email, default value and
        ' section. Y steps by 20, so the fields stack vertically.
        Dim TemplateFields As New CLS_Template_Field_Collection
        Dim arrRows As New List(Of String)
        arrRows.Add(String.Format("{0},{1},{2},Producto,Texto,{3},{4},No,0,No,No,No,No,,E", 0, 20, "Producto", 112, 100)) 'text
        arrRows.Add(String.Format("{0},{1},{2},BookOrigen,Texto,{3},{4},No,0,No,No,No,No,,E", 0, 40, "BookOrigen", 112, 100)) 'text
        arrRows.Add(String.Format("{0},{1},{2},BookDestino,Texto,{3},{4},No,0,No,No,No,No,,E", 0, 60, "BookDestino", 112, 100)) 'text
        arrRows.Add(String.Format("{0},{1},{2},BookDestinoInterno,Texto,{3},{4},No,0,No,No,No,No,,E", 0, 80, "BookDestinoInterno", 112, 100)) 'text

        arrRows.Add(String.Format("{0},{1},{2},CampoOrigen,Texto,{3},{4},No,0,No,No,No,No,,D", 0, 100, "CampoOrigen", 112, 100)) 'text
        arrRows.Add(String.Format("{0},{1},{2},CampoDestino,Texto,{3},{4},No,0,No,No,No,No,,D", 0, 120, "CampoDestino", 112, 50)) 'text
        arrRows.Add(String.Format("{0},{1},{2},TipoCampo,Texto,{3},{4},No,0,No,No,No,No,,D", 0, 140, "TipoCampo", 112, 50)) 'text
        arrRows.Add(String.Format("{0},{1},{2},Parametro,Texto,{3},{4},No,0,No,No,No,No,,D", 0, 160, "Parametro", 112, 50)) 'text

        ' Despite its name, longitudPorDefecto serves as the running tab index.
        Dim longitudPorDefecto As Integer = 0
        Dim tabIndexInicial As Integer = 5

        For Each row As String In arrRows
            Dim TemplateField As New CLS_Template_Fields
            Dim arrTemplateCamps() As String = row.Split(",")
            ' The counter is incremented before use, so tab indexes run 5, 10, 15 and so on, and
            ' the eighth field gets 40.
            longitudPorDefecto += tabIndexInicial
            TemplateField.Coord_X = Convert.ToInt32(arrTemplateCamps(0)) 'Left
            TemplateField.Coord_Y = Convert.ToInt32(arrTemplateCamps(1)) 'Top
            TemplateField.TabIndex = longitudPorDefecto
            TemplateField.FieldName = arrTemplateCamps(2) 'Field
            TemplateField.Description = arrTemplateCamps(3) 'Description
            ' A type not listed leaves FieldType unset; every spec here uses Texto.
            Select Case arrTemplateCamps(4) ' Tipo
                Case "Texto"
                    TemplateField.FieldType = "TEXTO" 'Fields Type
                Case "Clave"
                    TemplateField.FieldType = "CLAVE"
                Case "Numero"
                    TemplateField.FieldType = "NUMERO"
                    TemplateField.Letter = "" 'Campo en blanco
                Case "Fecha"
                    TemplateField.FieldType = "FECHA"
                Case "Archivo"
                    TemplateField.FieldType = "ARCHIVO"
                Case "SINO"
                    TemplateField.FieldType = "SINO"
            End Select

            TemplateField.Width = Convert.ToInt32(arrTemplateCamps(5)) 'Width
            ' A length of "0" leaves Length unset; these specs use 100 for the first five fields
            ' and 50 for the last three.
            If (arrTemplateCamps(6) <> "0") Then TemplateField.Length = Convert.ToInt32(arrTemplateCamps(6)) 'Length
            ' Only the exact string "Si" sets a flag to 1; here every flag is "No", so all become
            ' 0.
            TemplateField.isMandatory = If(arrTemplateCamps(7) = "Si", 1, 0) 'IsMandatory
            If (arrTemplateCamps(8) <> "0") Then TemplateField.BaseField = Convert.ToInt32(arrTemplateCamps(8)) ' BaseField
            TemplateField.Hide = If(arrTemplateCamps(9) = "Si", 1, 0) 'Hidden
            TemplateField.MultiLine = If(arrTemplateCamps(10) = "Si", 1, 0) ' MultiLine
            TemplateField.Read_Only = If(arrTemplateCamps(11) = "Si", 1, 0)
            TemplateField.IsEmail = If(arrTemplateCamps(12) = "Si", 1, 0)
            ' Index 13 lies between two adjacent commas, so each default value is an empty string.
            TemplateField.DefaultValue = arrTemplateCamps(13)

            ' "E" puts the four header fields in the header section and "D" puts the four detail
            ' fields in the detail section, matching CLS_FieldsImport_Info and its Detalle items;
            ' any other code leaves the section unset.
            If arrTemplateCamps(14) = "E" Then
                TemplateField.SectionType = "E"c
                TemplateField.ActualizaChecka = True
            ElseIf arrTemplateCamps(14) = "D" Then
                TemplateField.SectionType = "D"c
                TemplateField.ActualizaChecka = True
            End If

            TemplateFields.Add(TemplateField)
        Next

        Return TemplateFields
    End Function

End Class
End Namespace
