Imports System.Xml
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

Namespace BusinessLayer
    ''' <summary>
    ''' The payroll receipts (gRecibos): one book row per perception or deduction of each payroll
    ''' complement, with the receipt's header values repeated on every row.
    ''' </summary>
    Public Class CLS_ReciboBAL
        Inherits CLS_ReciboDAL

        ''' <summary>
        ''' Version that GetBookStructure copies into the template's Version property. Every book
        ''' structure this class builds carries this string, so changing it changes the version
        ''' recorded with the receipts template.
        ''' </summary>
        Public Const m_Version As String = "1.0.0.0"

        ''' <summary>The Nomina nodes of the complement nodes, or of the file when Any is empty.</summary>
        Private Shared Function NominaNodes(XmlPath As String, Any As IEnumerable(Of XmlElement)) As List(Of XElement)
            ' When complement elements are given and there is at least one, each is re-parsed from
            ' its OuterXml into a standalone XElement tree, so the later queries never walk the
            ' caller's XmlDocument. Otherwise the whole file at XmlPath is loaded. A Nothing or
            ' empty Any together with a Nothing path makes XElement.Load throw, so
            ' CreateReceptorNominaObject, which passes Nothing for the path, depends on Any
            ' holding elements.
            Dim roots As IEnumerable(Of XElement) = If(Any IsNot Nothing AndAlso Any.Any, Any.Select(Function(e) XElement.Parse(e.OuterXml)), {XElement.Load(XmlPath)})
            ' Matching on LocalName ignores the namespace, so a complement of either version is
            ' found as long as its element is named Nomina. DescendantsAndSelf also catches the
            ' case where a root is itself the Nomina node. Results come in document order and are
            ' materialized with ToList. An input with no Nomina element gives an empty list, on
            ' which the callers that use First throw InvalidOperationException.
            Return roots.SelectMany(Function(e) e.DescendantsAndSelf.Where(Function(x) x.Name.LocalName = "Nomina")).ToList
        End Function

        ''' <summary>
        ''' Looks only at direct children, compares local names so any prefix or namespace matches,
        ''' and returns the first hit. The null-conditional returns Nothing both when Node is
        ''' Nothing and when no child has the name, so Values and CreateReceptorNominaObject can
        ''' chain it without their own checks.
        ''' </summary>
        Private Shared Function Child(Node As XElement, Name As String) As XElement
            Return Node?.Elements.FirstOrDefault(Function(x) x.Name.LocalName = Name)
        End Function

        ''' <summary>The attributes of the Nomina node with its Receptor's and Emisor's (Emisor Curp as EmisorCurp, Antigüedad as Antiguedad).</summary>
        Private Shared Function Values(Nomina As XElement) As Dictionary(Of String, String)
            ' Keys compare case-insensitively. As a result, a later lookup with a column name such
            ' as CURP finds the key Curp, and two attributes whose names differ only in case
            ' collapse into one entry.
            Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ' Visits the Nomina node, then its Receptor child, then its Emisor child, skipping
            ' whichever is missing. This order sets precedence: with the first-wins check below, a
            ' name on Nomina beats the same name on Receptor, and Receptor's beats Emisor's. For
            ' example, a RegistroPatronal present on both Nomina and Emisor keeps Nomina's value.
            For Each e In {Nomina, Child(Nomina, "Receptor"), Child(Nomina, "Emisor")}.Where(Function(x) x IsNot Nothing)
                ' In LINQ to XML, xmlns declarations appear as attributes; excluding them keeps
                ' namespace prefixes out of the dictionary. Other namespaced attributes are kept
                ' and keyed by their local name only.
                For Each a In e.Attributes.Where(Function(x) Not x.IsNamespaceDeclaration)
                    ' Emisor's Curp attribute, in any casing, becomes EmisorCurp so it cannot
                    ' collide with the worker's Curp taken from Nomina or Receptor. Every other
                    ' name is kept, with lowercase ü turned into u, so Antigüedad becomes
                    ' Antiguedad, the key CreateReceptorNominaObject looks up and the name of the
                    ' receipts field. An uppercase Ü is left as it is.
                    Dim k As String = If(e.Name.LocalName = "Emisor" AndAlso a.Name.LocalName.ToUpper = "CURP", "EmisorCurp", a.Name.LocalName.Replace("ü", "u"))
                    ' First writer wins. Without this check, a Receptor or Emisor attribute would
                    ' overwrite a Nomina attribute of the same name, reversing the precedence set
                    ' by the element order. Values are stored as the raw attribute strings, with
                    ' no conversion or trimming.
                    If Not d.ContainsKey(k) Then d(k) = a.Value
                Next
            Next
            ' Each call builds a new dictionary, so a caller may add or overwrite keys, as
            ' NominaDataSet does, without affecting other receipts.
            Return d
        End Function

        ''' <summary>The receipt rows of one Nomina node in a new (unsaved) gRecibos dataset.</summary>
        Private Function NominaDataSet(Nomina As XElement, Comprobante As cfdv3_2.Comprobante, UUID As String) As CLS_BookDataset
            ' Builds the dataset for the book named by BookName on this object's ConnectionString.
            ' The condition 1 > 2 is false for every row, and the only rows this method puts into
            ' HeaderTable are the ones it builds below. Nothing here stores them; Save does so by
            ' calling Update on each returned dataset.
            Dim ds As New CLS_BookDataset(BookName, "1 > 2", Nothing, ConnectionString)
            ' Header values shared by every row of this receipt: the merged Nomina, Receptor and
            ' Emisor attributes, extended below with values from the comprobante.
            Dim head As Dictionary(Of String, String) = Values(Nomina)
            ' UUID without hyphens, e.g. "AB12-CD34" gives "AB12CD34"; Save returns the same
            ' string so the caller can find these rows. A Nothing UUID throws
            ' NullReferenceException here. Because this is an indexer assignment, it overwrites
            ' any XML attribute that happened to be named ClaveNomina.
            head("ClaveNomina") = UUID.Replace("-", "")
            ' Receptor's rfc and nombre from the deserialized comprobante overwrite any same-named
            ' XML attribute, the keys matching case-insensitively. When Comprobante or its
            ' Receptor is Nothing the values become Nothing, which the column fill skips, so the
            ' columns keep their defaults.
            head("RFC") = Comprobante?.Receptor?.rfc : head("RazonSocial") = Comprobante?.Receptor?.nombre
            ' Same rule for serie, folio and Moneda. Every row of the receipt repeats these values
            ' because each row copies head.
            head("Serie") = Comprobante?.serie : head("Folio") = Comprobante?.folio : head("Moneda") = Comprobante?.Moneda
            ' Descendants searches at any depth, so lines nested under Percepciones or Deducciones
            ' containers are found as well as direct children. Both kinds are taken in document
            ' order into one list, so perceptions and deductions stay interleaved as in the file.
            Dim lines = Nomina.Descendants.Where(Function(x) x.Name.LocalName = "Percepcion" OrElse x.Name.LocalName = "Deduccion").ToList
            ' With no lines, the loop still runs once with Nothing, so a receipt without
            ' perceptions or deductions yields one row carrying only the header values. Otherwise
            ' there is one row per line; e.g. three perceptions and two deductions give five rows,
            ' each repeating the same header.
            For Each l In If(lines.Count = 0, New List(Of XElement) From {Nothing}, lines)
                ' Each row gets its own copy of head, so one line's attributes never leak into the
                ' next row. The comparer is passed again because the copying constructor would
                ' otherwise use the default case-sensitive comparer.
                Dim v As New Dictionary(Of String, String)(head, StringComparer.OrdinalIgnoreCase)
                If l IsNot Nothing Then
                    ' Copies every attribute of the line and overwrites header keys of the same
                    ' name for this row only. Importe is renamed DeduccionImporte for perceptions
                    ' and deductions alike, so both kinds put their amount in the DeduccionImporte
                    ' field. Other names such as Clave, Concepto, ImporteGravado or ImporteExento
                    ' keep their own names.
                    For Each a In l.Attributes : v(If(a.Name.LocalName = "Importe", "DeduccionImporte", a.Name.LocalName)) = a.Value : Next
                    ' First letter of the element's local name: "P" for a Percepcion line, "D" for
                    ' a Deduccion line. The header-only row gets no value, so its
                    ' TipoPercepcion_Deduccion column keeps its default.
                    v("TipoPercepcion_Deduccion") = l.Name.LocalName.Substring(0, 1)
                End If
                ' NewRow gives a row with HeaderTable's schema and defaults that is not yet part
                ' of the table. Columns that receive no value below stay at those defaults.
                Dim r As DataRow = ds.HeaderTable.NewRow
                ' Walks the table's columns rather than the dictionary, so XML values with no
                ' matching column are silently dropped and no column is ever added.
                For Each c As DataColumn In ds.HeaderTable.Columns
                    ' The key lookup uses the dictionary's case-insensitive comparer, so a column
                    ' named CURP takes the key Curp. Empty or Nothing values are skipped rather
                    ' than stored. ADO.NET converts the string to the column's data type on
                    ' assignment, and a value that cannot be converted makes this assignment
                    ' throw.
                    If v.ContainsKey(c.ColumnName) AndAlso Not String.IsNullOrEmpty(v(c.ColumnName)) Then r(c) = v(c.ColumnName)
                Next
                ' Adding the row puts it in the table with RowState Added; the Update that Save
                ' calls later acts on such rows.
                ds.HeaderTable.Rows.Add(r)
            Next
            ' Holds one row per line, or a single header-only row, for exactly one Nomina node.
            Return ds
        End Function

        ''' <summary>The receipt rows of the first payroll complement (1.1) of the CFDI.</summary>
        Public Function GetNominaBookDataSet(XmlPath As String, Comprobante As cfdv3_2.Comprobante, UUID As String) As CLS_BookDataset
            ' Uses the complement elements when the comprobante carries any, and otherwise reads
            ' the file. Only the first Nomina node is used even if several exist. First throws
            ' InvalidOperationException when none is found, and a Nothing Comprobante falls back
            ' to the file through the null-conditionals.
            Return NominaDataSet(NominaNodes(XmlPath, Comprobante?.Complemento?.Any).First, Comprobante, UUID)
        End Function

        ''' <summary>One dataset per payroll complement (1.2 allows several).</summary>
        Public Function GetNomina12BookDataSet_List(XmlPath As String, Comprobante As cfdv3_2.Comprobante, UUID As String) As List(Of CLS_BookDataset)
            ' Builds one dataset per Nomina node, in document order. No node gives an empty list
            ' rather than an exception, so Save then stores nothing. Every dataset gets the same
            ' ClaveNomina, taken from the single UUID.
            Return NominaNodes(XmlPath, Comprobante?.Complemento?.Any).Select(Function(n) NominaDataSet(n, Comprobante, UUID)).ToList
        End Function

        ''' <summary>Stores the receipts of the CFDI file; RazonSocial gets the issuer's name. Returns the ClaveNomina.</summary>
        Public Function Save(XmlPath As String, Comprobante As cfdv3_2.Comprobante, ByRef RazonSocial As String, UUID As String) As String
            ' Set before anything is stored, so the caller's variable already holds the issuer's
            ' name even if an Update below throws. This is Emisor's nombre, while the rows'
            ' RazonSocial column holds the Receptor's name.
            RazonSocial = Comprobante?.Emisor?.nombre
            ' Each complement's dataset is updated on its own. No shared transaction is opened
            ' here, so if a later Update throws, datasets already updated stay stored.
            For Each ds In GetNomina12BookDataSet_List(XmlPath, Comprobante, UUID)
                ds.Update()
            Next
            ' Same hyphen-stripping as the ClaveNomina column, so the returned key matches the
            ' stored rows. It is returned even when no Nomina node was found and nothing was
            ' stored.
            Return UUID.Replace("-", "")
        End Function

        ''' <summary>Stores the payments of a payment-complement XML text, linked to the CFDI ComprobanteId (its gMaestra record, also as OperacionId).</summary>
        Public Sub Save3_3Pagos(XML As String, ComprobanteId As Integer, ConnectionString As String, Is_eFact_ReceivedCFD As Boolean)
            ' Parses the payment-complement text and inserts the rows it yields through the
            ' complementos de pagos business object. Inside this method, ConnectionString refers
            ' to the parameter, not to this object's property, so every insert below goes to the
            ' connection the caller passes.
            Dim bal As New CLS_ComplementosPagosBAL
            ' One pass per payment in the XML, in the order GetListPagosFromXML returns them. A
            ' payment's children are inserted before the next payment begins.
            For Each p In bal.GetListPagosFromXML(XML, False)
                ' Both links point at the same CFDI record id, so the payment rows can be found
                ' through either ComprobanteId or OperacionId.
                p.ComprobanteId = ComprobanteId : p.OperacionId = ComprobanteId
                ' The payment must be inserted first because the id Insert2 returns is the
                ' OperacionId that links every child row below.
                Dim id As Integer = bal.Insert2(p, ConnectionString)
                ' Each related document is tied to the payment id just returned.
                For Each d In p.Documentos : d.OperacionId = id : bal.Insert3(d, ConnectionString) : Next
                ' The tax row is also tied to the payment id. Insert4's result is not kept, so no
                ' child row points at the tax row itself.
                For Each i In p.Impuestos
                    ' Inserting the tax row first keeps the order payment, documents, tax,
                    ' withholdings, transfers for every payment.
                    i.OperacionId = id : bal.Insert4(i, ConnectionString)
                    ' Withholdings carry the payment id, not an id of their tax row; queries can
                    ' join them to the payment only.
                    For Each r In i.Retenciones : r.OperacionId = id : bal.Insert5(r, ConnectionString) : Next
                    ' Transfers follow the same rule as withholdings: OperacionId is the payment's
                    ' id.
                    For Each t In i.Traslados : t.OperacionId = id : bal.Insert6(t, ConnectionString) : Next
                Next
            Next
        End Sub

        ''' <summary>Copies the payroll's FechaPago, PeriodicidadPago and TipoNomina onto the gMaestra row (1.1 complement).</summary>
        Public Sub FillgMaestraObjectWithRecibo(gMaestra As CLS_gMaestraInfo, XmlPath As String)
            ' Always reads the file, since Nothing is passed for the complement elements, and uses
            ' the first Nomina node, throwing when there is none. Because Values merges Receptor's
            ' attributes, keys that sit on Receptor are also found here.
            Dim v As Dictionary(Of String, String) = Values(NominaNodes(XmlPath, Nothing).First)
            ' CDate parses with the current culture; an ISO date such as "2017-01-31" converts,
            ' while unparsable text throws InvalidCastException. A missing attribute leaves the
            ' existing FechaPago untouched rather than clearing it.
            If v.ContainsKey("FechaPago") Then gMaestra.FechaPago = CDate(v("FechaPago"))
            ' Copied as the raw attribute string. In a 1.2 complement it comes from Receptor
            ' through the merged dictionary, unless Nomina itself carries the same name.
            If v.ContainsKey("PeriodicidadPago") Then gMaestra.PeriodicidadPago = v("PeriodicidadPago")
            ' Each of the three fields is set only when its key exists, so partial XML updates
            ' only what it has.
            If v.ContainsKey("TipoNomina") Then gMaestra.TipoNomina = v("TipoNomina")
        End Sub

        ''' <summary>The same for a 1.2 complement (PeriodicidadPago is on its Receptor).</summary>
        Public Sub FillgMaestraObjectWithRecibo12(gMaestra As CLS_gMaestraInfo, XmlPath As String)
            ' Simply delegates. It works for 1.2 because Values already folds Receptor's
            ' attributes into the dictionary, where PeriodicidadPago is found.
            FillgMaestraObjectWithRecibo(gMaestra, XmlPath)
        End Sub

        ''' <summary>The payroll Emisor and Receptor of the complement nodes.</summary>
        Public Function CreateReceptorNominaObject(Any As IEnumerable(Of XmlElement)) As CFDLib.Entities.Complementos.Nomina12.NominaEntity
            ' Reads only the complement elements (path Nothing) and takes the first Nomina node.
            ' Empty or Nothing Any makes the file load fail, and no Nomina node makes First throw.
            ' The merged dictionary means each value below comes from Nomina first, then Receptor,
            ' then Emisor.
            Dim n As XElement = NominaNodes(Nothing, Any).First, v As Dictionary(Of String, String) = Values(n)
            Dim result As New CFDLib.Entities.Complementos.Nomina12.NominaEntity
            ' Every assignment is guarded by ContainsKey, so missing attributes leave the entity's
            ' defaults in place instead of setting Nothing.
            With result.Receptor
                ' The worker's Curp only: an Emisor Curp was renamed EmisorCurp in Values and
                ' cannot land here, and the case-insensitive key also matches CURP.
                If v.ContainsKey("Curp") Then .Curp = v("Curp")
                If v.ContainsKey("NumEmpleado") Then .NumEmpleado = v("NumEmpleado")
                If v.ContainsKey("Departamento") Then .Departamento = v("Departamento")
                If v.ContainsKey("Puesto") Then .Puesto = v("Puesto")
                ' The key is the normalized Antiguedad that Values produces from Antigüedad; the
                ' entity's property keeps the ü spelling.
                If v.ContainsKey("Antiguedad") Then .Antigüedad = v("Antiguedad")
                If v.ContainsKey("NumSeguridadSocial") Then .NumSeguridadSocial = v("NumSeguridadSocial")
                If v.ContainsKey("RiesgoPuesto") Then .RiesgoPuesto = v("RiesgoPuesto")
                If v.ContainsKey("TipoRegimen") Then .TipoRegimen = v("TipoRegimen")
                If v.ContainsKey("TipoJornada") Then .TipoJornada = v("TipoJornada")
                If v.ContainsKey("TipoContrato") Then .TipoContrato = v("TipoContrato")
                If v.ContainsKey("Sindicalizado") Then .Sindicalizado = v("Sindicalizado")
                ' Found whether the attribute sits on Nomina (1.1) or on Receptor (1.2), since
                ' both feed the same dictionary.
                If v.ContainsKey("PeriodicidadPago") Then .PeriodicidadPago = v("PeriodicidadPago")
                ' Salary values are assigned as the raw strings read from the XML; no numeric
                ' parsing happens in this method.
                If v.ContainsKey("SalarioBaseCotApor") Then .SalarioBaseCotApor = v("SalarioBaseCotApor")
                If v.ContainsKey("SalarioDiarioIntegrado") Then .SalarioDiarioIntegrado = v("SalarioDiarioIntegrado")
                ' Bank data, like the fields above, is taken from whichever element first carries
                ' the attribute.
                If v.ContainsKey("CuentaBancaria") Then .CuentaBancaria = v("CuentaBancaria")
                If v.ContainsKey("Banco") Then .Banco = v("Banco")
                If v.ContainsKey("ClaveEntFed") Then .ClaveEntFed = v("ClaveEntFed")
                ' The only converted value: CDate parses with the current culture and throws
                ' InvalidCastException on text it cannot read.
                If v.ContainsKey("FechaInicioRelLaboral") Then .FechaInicioRelLaboral = CDate(v("FechaInicioRelLaboral"))
            End With
            ' Read from the Emisor child directly rather than from the merged dictionary, so a
            ' RegistroPatronal on the Nomina node itself, which Values would prefer, is not used
            ' here. Nothing when there is no Emisor or no such attribute.
            result.Emisor.RegistroPatronal = Child(n, "Emisor")?.Attribute("RegistroPatronal")?.Value
            Return result
        End Function

        ''' <summary>The payroll of a CFDI file: receptor, perceptions, deductions, overtime and disabilities.</summary>
        Public Function GetNominaObject(XmlPath As String) As CFDLib.Entities.NominaEntity
            ' Reads the file and takes the first Nomina node; a file without one throws
            ' InvalidOperationException.
            Dim n As XElement = NominaNodes(XmlPath, Nothing).First
            ' Helper yielding the Nomina node's descendants with the given local name, at any
            ' depth and in document order; it is evaluated lazily when AddRange enumerates it.
            Dim nodes = Function(name As String) n.Descendants.Where(Function(x) x.Name.LocalName = name)
            ' Helper returning an attribute's value, or Nothing when absent. Attribute names match
            ' exactly and without namespace, so casing must match the XML.
            Dim a = Function(x As XElement, name As String) x.Attribute(name)?.Value
            ' Serializes the Nomina node and reloads it as an XmlDocument so its DocumentElement
            ' can be passed to CreateReceptorNominaObject, which takes XmlElement. The receptor
            ' mapping is therefore shared, not duplicated. Only the Receptor part of that result
            ' is kept; its Emisor is discarded.
            Dim result As New CFDLib.Entities.NominaEntity With {.Receptor = CreateReceptorNominaObject({New XmlDocument With {.InnerXml = n.ToString}.DocumentElement}).Receptor}
            ' Each Percepcion gives an entity with only Clave and Concepto; amounts and the other
            ' attributes are not copied.
            result.PercepcionesEntity.PersepcionEntity.AddRange(nodes("Percepcion").Select(Function(x) New CFDLib.Entities.PercepcionEntity With {.Clave = a(x, "Clave"), .Concepto = a(x, "Concepto")}))
            ' Deductions get the same two values, Clave and Concepto.
            result.DeduccionesEntity.DeduccionEntity.AddRange(nodes("Deduccion").Select(Function(x) New CFDLib.Entities.DeduccionEntity With {.Clave = a(x, "Clave"), .Concepto = a(x, "Concepto")}))
            ' Overtime nodes keep only TipoHoras.
            result.HorasExtraEntity.AddRange(nodes("HorasExtra").Select(Function(x) New CFDLib.Entities.HoraExtraEntity With {.TipoHoras = a(x, "TipoHoras")}))
            ' Disability nodes keep only TipoIncapacidad; the result reflects just the first
            ' Nomina node of the file.
            result.IncapacidadEntity.AddRange(nodes("Incapacidad").Select(Function(x) New CFDLib.Entities.IncapacidadEntity With {.TipoIncapacidad = a(x, "TipoIncapacidad")}))
            Return result
        End Function

        ''' <summary>
        ''' The gRecibos fields: one per CLS_ReciboInfo.FieldNames column but Id (NUM_DOC), in the order of
        ''' the properties; numbers NUMERO 100, texts TEXTO 250, dates FECHA 20, flags SINO 1.
        ''' </summary>
        Public Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
            ' Every field below follows one layout: Coord_X 5, Coord_Y = 5 + 20 × (TabIndex − 1),
            ' Width 112, SectionType "E", visible and editable. E.g. TabIndex 103 gives 5 + 20 ×
            ' 102 = 2045. Inserting a field in the middle means shifting the Coord_Y and TabIndex
            ' of all that follow.
            Try
                ' Filled in tab order; the list order and TabIndex agree, 1 through 103.
                Dim _Template_Fields As New CLS_Template_Field_Collection
                ' This first instance is replaced before use; each field below starts from its own
                ' New.
                Dim _Template_Field As New CLS_Template_Fields

                ' The first of ten NUMERO fields (TabIndex 1 to 10), each with Length 100.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 5
                    .Description = "ComprobanteId"
                    ' No code in this class sets it; it is left for whatever links a receipt row
                    ' to its CFDI record.
                    .FieldName = "ComprobanteId"
                    .FieldType = "NUMERO"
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
                    .Description = "ComprobanteBookId"
                    ' A NUMERO field at Coord_Y 25, the second row of the layout.
                    .FieldName = "ComprobanteBookId"
                    .FieldType = "NUMERO"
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
                    .Description = "IdBitacora"
                    ' Third of the leading numeric fields, at Coord_Y 45.
                    .FieldName = "IdBitacora"
                    .FieldType = "NUMERO"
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
                    .Description = "IdOperation"
                    ' Fourth of the leading numeric fields, at Coord_Y 65.
                    .FieldName = "IdOperation"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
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
                    .Description = "Sucursal"
                    ' Fifth of the leading numeric fields, at Coord_Y 85.
                    .FieldName = "Sucursal"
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

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 105
                    .Description = "CompensacionAnio"
                    ' If a merged Nomina, Receptor or Emisor attribute carries this name,
                    ' NominaDataSet fills it; the column's numeric type makes the string convert
                    ' on assignment.
                    .FieldName = "CompensacionAnio"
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

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 125
                    .Description = "DiasHorasExtra"
                    ' Same rule as the other leading numeric fields: filled from the XML only when
                    ' an attribute of that exact name (any case) exists.
                    .FieldName = "DiasHorasExtra"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 7
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 145
                    .Description = "DiasIncapacidad"
                    ' A NUMERO field at Coord_Y 145 (TabIndex 8).
                    .FieldName = "DiasIncapacidad"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 8
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 165
                    .Description = "HorasExtra"
                    ' NominaDataSet writes into a column only when a dictionary key matches its
                    ' name case-insensitively, so this field is filled only if some merged
                    ' attribute or line attribute is named HorasExtra.
                    .FieldName = "HorasExtra"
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
                    .Description = "SepNumAniosServicio"
                    ' The last of the first numeric block; TabIndex 10, Coord_Y 185.
                    .FieldName = "SepNumAniosServicio"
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
                ' From here to TabIndex 66 all fields are TEXTO with Length 250.
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 205
                    .Description = "Antiguedad"
                    ' Filled from the Antigüedad attribute, because Values rewrites the ü so the
                    ' key becomes Antiguedad.
                    .FieldName = "Antiguedad"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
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
                    .Description = "Banco"
                    ' Filled from a Banco attribute on Nomina or Receptor, whichever Values took
                    ' first.
                    .FieldName = "Banco"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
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
                    .Description = "CLABE"
                    .FieldName = "CLABE"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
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
                    .Description = "CURP"
                    ' The key Curp from Values matches this name case-insensitively, so the
                    ' worker's Curp lands here; Emisor's goes to EmisorCurp.
                    .FieldName = "CURP"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 14
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 285
                    .Description = "Calle"
                    .FieldName = "Calle"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 15
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 305
                    .Description = "Clave"
                    ' Comes from a Percepcion or Deduccion line's Clave attribute, so it differs
                    ' per row. The header-only row leaves it at its default.
                    .FieldName = "Clave"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 16
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 325
                    .Description = "ClaveEntFed"
                    ' Taken from the merged header values; the same on every row of a receipt.
                    .FieldName = "ClaveEntFed"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 17
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 345
                    .Description = "ClaveNomina"
                    ' Set by NominaDataSet from the UUID with hyphens removed, overriding any
                    ' attribute; it is the key Save returns.
                    .FieldName = "ClaveNomina"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 18
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 365
                    .Description = "CodigoPostal"
                    .FieldName = "CodigoPostal"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 19
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 385
                    .Description = "Colonia"
                    .FieldName = "Colonia"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 20
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 405
                    .Description = "Concepto"
                    ' Line-level like Clave: each Percepcion or Deduccion row carries its own
                    ' Concepto.
                    .FieldName = "Concepto"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 21
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 425
                    .Description = "ConceptoPago"
                    .FieldName = "ConceptoPago"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 22
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 445
                    .Description = "CondicionesDePago"
                    .FieldName = "CondicionesDePago"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 23
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 465
                    ' Filled from a CuentaBancaria attribute found on Nomina or Receptor.
                    .Description = "CuentaBancaria"
                    .FieldName = "CuentaBancaria"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 24
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 485
                    .Description = "Departamento"
                    .FieldName = "Departamento"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 25
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 505
                    .Description = "Email"
                    .FieldName = "Email"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 26
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 525
                    .Description = "EmisorCurp"
                    ' Receives Emisor's Curp, which Values renamed to this key so it does not
                    ' overwrite the worker's Curp.
                    .FieldName = "EmisorCurp"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 27
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 545
                    .Description = "ErrorMessage"
                    .FieldName = "ErrorMessage"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 28
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 565
                    .Description = "Estado"
                    .FieldName = "Estado"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 29
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 585
                    .Description = "Folio"
                    ' Overwritten from the comprobante's folio on every row; an XML attribute of
                    ' this name never wins.
                    .FieldName = "Folio"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 30
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 605
                    .Description = "FormaPago"
                    .FieldName = "FormaPago"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 31
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 625
                    .Description = "Localidad"
                    .FieldName = "Localidad"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 32
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 645
                    .Description = "MetodoPago"
                    .FieldName = "MetodoPago"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 33
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 665
                    .Description = "Moneda"
                    ' Set from the comprobante's Moneda for every row of the receipt.
                    .FieldName = "Moneda"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 34
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 685
                    .Description = "Municipio"
                    .FieldName = "Municipio"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 35
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 705
                    .Description = "NoControl"
                    .FieldName = "NoControl"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 36
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 725
                    .Description = "NoExterior"
                    .FieldName = "NoExterior"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 37
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 745
                    .Description = "NoInterior"
                    .FieldName = "NoInterior"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 38
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 765
                    .Description = "NumEmpleado"
                    ' Filled from the NumEmpleado attribute of Nomina or Receptor; the same value
                    ' repeats on every row.
                    .FieldName = "NumEmpleado"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 39
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 785
                    .Description = "NumSeguridadSocial"
                    .FieldName = "NumSeguridadSocial"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 40
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 805
                    .Description = "OrigenRecurso"
                    .FieldName = "OrigenRecurso"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 41
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 825
                    .Description = "OtroPagoClave"
                    .FieldName = "OtroPagoClave"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 42
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 845
                    .Description = "OtroPagoConcepto"
                    .FieldName = "OtroPagoConcepto"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 43
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 865
                    .Description = "Pais"
                    .FieldName = "Pais"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 44
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 885
                    .Description = "PeriodicidadPago"
                    ' Read from Nomina in a 1.1 complement and from Receptor in 1.2, through the
                    ' merged dictionary.
                    .FieldName = "PeriodicidadPago"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 45
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 905
                    .Description = "Puesto"
                    .FieldName = "Puesto"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 46
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 925
                    .Description = "RFC"
                    ' Filled from the comprobante's Receptor rfc, not from any XML attribute named
                    ' RFC.
                    .FieldName = "RFC"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 47
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 945
                    .Description = "RazonSocial"
                    ' Holds the comprobante Receptor's nombre; Save hands the Emisor's nombre to
                    ' its caller instead.
                    .FieldName = "RazonSocial"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 48
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 965
                    .Description = "Referencia"
                    .FieldName = "Referencia"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 49
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 985
                    .Description = "RegistroPatronal"
                    ' Comes from whichever of Nomina or Emisor carries RegistroPatronal first,
                    ' Nomina winning when both do.
                    .FieldName = "RegistroPatronal"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 50
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1005
                    .Description = "RfcPatronOrigen"
                    ' An Emisor attribute of this name reaches the row through Values' merge, as
                    ' every Emisor attribute except Curp keeps its own name.
                    .FieldName = "RfcPatronOrigen"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 51
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1025
                    .Description = "RiesgoPuesto"
                    .FieldName = "RiesgoPuesto"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 52
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1045
                    .Description = "Serie"
                    ' Overwritten from the comprobante's serie for every row.
                    .FieldName = "Serie"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 53
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1065
                    .Description = "Series_Folios"
                    .FieldName = "Series_Folios"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 54
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1085
                    .Description = "Sindicalizado"
                    .FieldName = "Sindicalizado"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 55
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1105
                    .Description = "SubRFCLabora"
                    .FieldName = "SubRFCLabora"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 56
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1125
                    .Description = "TipoContrato"
                    .FieldName = "TipoContrato"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 57
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1145
                    .Description = "TipoHorasExtra"
                    .FieldName = "TipoHorasExtra"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 58
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1165
                    .Description = "TipoIncapacidad"
                    .FieldName = "TipoIncapacidad"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 59
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1185
                    .Description = "TipoJornada"
                    .FieldName = "TipoJornada"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 60
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1205
                    .Description = "TipoMovimiento"
                    ' Like the other fields, filled only when a merged attribute shares its name
                    ' case-insensitively.
                    .FieldName = "TipoMovimiento"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 61
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1225
                    .Description = "TipoNomina"
                    .FieldName = "TipoNomina"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 62
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1245
                    .Description = "TipoOtroPago"
                    .FieldName = "TipoOtroPago"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 63
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1265
                    .Description = "TipoPercepcion_Deduccion"
                    ' Holds "P" or "D", the first letter of the line's element name; empty on the
                    ' header-only row.
                    .FieldName = "TipoPercepcion_Deduccion"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 64
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1285
                    .Description = "TipoRegimen"
                    .FieldName = "TipoRegimen"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 65
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1305
                    .Description = "Version"
                    ' Receives the Nomina node's own Version attribute, which Values reads first,
                    ' so a Receptor or Emisor attribute of that name is ignored.
                    .FieldName = "Version"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 250
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 66
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                ' FECHA fields (TabIndex 67 to 70) have Length 20. The XML value is assigned as a
                ' string and converted by the column's type, and a value that will not convert
                ' throws.
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1325
                    .Description = "FechaPago"
                    .FieldName = "FechaPago"
                    .FieldType = "FECHA"
                    .Hide = False
                    .Length = 20
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 67
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1345
                    .Description = "FechaInicialPago"
                    ' Filled from the Nomina node's attribute of the same name.
                    .FieldName = "FechaInicialPago"
                    .FieldType = "FECHA"
                    .Hide = False
                    .Length = 20
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 68
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1365
                    .Description = "FechaFinalPago"
                    ' Filled the same way, from the Nomina attribute with this name.
                    .FieldName = "FechaFinalPago"
                    .FieldType = "FECHA"
                    .Hide = False
                    .Length = 20
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 69
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1385
                    .Description = "FechaInicioRelLaboral"
                    ' Filled from Receptor or Nomina; CreateReceptorNominaObject parses the same
                    ' value with CDate.
                    .FieldName = "FechaInicioRelLaboral"
                    .FieldType = "FECHA"
                    .Hide = False
                    .Length = 20
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 70
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                ' A second NUMERO block begins here (TabIndex 71 to 100), with Length 100 like the
                ' first.
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1405
                    .Description = "AccionPrecioAlOtorgarse"
                    .FieldName = "AccionPrecioAlOtorgarse"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 71
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1425
                    .Description = "AccionValorMercado"
                    .FieldName = "AccionValorMercado"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 72
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1445
                    .Description = "CompensacionRemanenteSalFav"
                    .FieldName = "CompensacionRemanenteSalFav"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 73
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1465
                    .Description = "CompensacionSaldoAFavor"
                    .FieldName = "CompensacionSaldoAFavor"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 74
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1485
                    .Description = "DeduccionImporte"
                    ' Receives the Importe of every line, perceptions and deductions alike,
                    ' because NominaDataSet renames Importe to this key for both.
                    .FieldName = "DeduccionImporte"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 75
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1505
                    .Description = "DescuentoIncapacidad"
                    .FieldName = "DescuentoIncapacidad"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 76
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1525
                    .Description = "ImporteExento"
                    ' Line-level amount copied under its own name from each Percepcion line that
                    ' has it.
                    .FieldName = "ImporteExento"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 77
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1545
                    .Description = "ImporteGravado"
                    ' Same as ImporteExento: taken per line, so each row holds its own line's
                    ' value.
                    .FieldName = "ImporteGravado"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 78
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1565
                    .Description = "ImporteMonetario"
                    .FieldName = "ImporteMonetario"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 79
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1585
                    .Description = "ImportePagadoHorasExtra"
                    .FieldName = "ImportePagadoHorasExtra"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 80
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1605
                    .Description = "IVAImporte"
                    .FieldName = "IVAImporte"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 81
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1625
                    .Description = "JubIngresoAcumulable"
                    .FieldName = "JubIngresoAcumulable"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 82
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1645
                    .Description = "JubIngresoNoAcumulable"
                    .FieldName = "JubIngresoNoAcumulable"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 83
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1665
                    .Description = "JubMontoDiario"
                    .FieldName = "JubMontoDiario"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 84
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1685
                    .Description = "JubTotalParcialidad"
                    .FieldName = "JubTotalParcialidad"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 85
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1705
                    .Description = "JubTotalPagado"
                    .FieldName = "JubTotalPagado"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 86
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1725
                    .Description = "MontoRecursoPropio"
                    .FieldName = "MontoRecursoPropio"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 87
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1745
                    .Description = "NumDiasPagados"
                    ' Taken from the Nomina attribute of this name; the same on every row of the
                    ' receipt.
                    .FieldName = "NumDiasPagados"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 88
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1765
                    .Description = "OtroPagoImporte"
                    .FieldName = "OtroPagoImporte"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 89
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1785
                    .Description = "OtroPagoSubsidioCausado"
                    .FieldName = "OtroPagoSubsidioCausado"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 90
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1805
                    .Description = "SalarioBaseCotApor"
                    ' Found on Nomina or Receptor through the merged header values.
                    .FieldName = "SalarioBaseCotApor"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 91
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1825
                    .Description = "SalarioDiarioIntegrado"
                    ' Found the same way as SalarioBaseCotApor, on Nomina or Receptor.
                    .FieldName = "SalarioDiarioIntegrado"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 92
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1845
                    .Description = "SepIngresoAcumulable"
                    .FieldName = "SepIngresoAcumulable"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 93
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1865
                    .Description = "SepIngresoNoAcumulable"
                    .FieldName = "SepIngresoNoAcumulable"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 94
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1885
                    .Description = "SepTotalPagado"
                    .FieldName = "SepTotalPagado"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 95
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1905
                    .Description = "SepUltimoSueldoMensOrd"
                    .FieldName = "SepUltimoSueldoMensOrd"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 96
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1925
                    .Description = "SubPorcentajeTiempo"
                    .FieldName = "SubPorcentajeTiempo"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 97
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1945
                    .Description = "Subtotal"
                    .FieldName = "Subtotal"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 98
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1965
                    .Description = "TipodeCambio"
                    .FieldName = "TipodeCambio"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 99
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 1985
                    .Description = "Total"
                    ' NominaDataSet copies only serie, folio, Moneda and the receptor's rfc and
                    ' nombre from the comprobante, so this field is filled only if an XML
                    ' attribute of the merged payroll elements is named Total.
                    .FieldName = "Total"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 100
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                ' The last three fields are SINO flags with Length 1 (TabIndex 101 to 103).
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 2005
                    .Description = "IsCanceled"
                    .FieldName = "IsCanceled"
                    .FieldType = "SINO"
                    .Hide = False
                    .Length = 1
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 101
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 2025
                    .Description = "IsInGuardata"
                    ' A SINO flag at Coord_Y 2025 (TabIndex 102).
                    .FieldName = "IsInGuardata"
                    .FieldType = "SINO"
                    .Hide = False
                    .Length = 1
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 102
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 2045
                    .Description = "Procesado"
                    ' The last field: TabIndex 103 at Coord_Y 2045.
                    .FieldName = "Procesado"
                    .FieldType = "SINO"
                    .Hide = False
                    .Length = 1
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 103
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                Return _Template_Fields
            Catch ex As Exception
                ' Prefixes the method name to the message; unlike GetBookStructure, the original
                ' exception is not passed on as InnerException.
                Throw New Exception(String.Format("GetTemplateFieldCollection: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Wraps the template fields into the structure that describes the receipts book for the
        ''' given assembly name.
        ''' </summary>
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            ' Stays Nothing only if construction fails, and in that case the Catch rethrows, so a
            ' normal return always carries a structure.
            Dim result As CLS_BookStructure = Nothing

            Try
                Dim BookInfo As New CLS_BookInfo

                ' The same description is also passed to the CLS_BookStructure constructor below.
                BookInfo.Description = "Recibos de nómina"
                ' Marks the book as belonging to a module.
                BookInfo.IsForModule = True
                ' The book name comes from m_BookName, the same member
                ' GetOrCreateDefaultFormatPrint uses to find its header table.
                BookInfo.Name = m_BookName

                Dim template As New CLS_Template
                ' The template is described by the book's name.
                template.Description = m_BookName
                ' A fresh field collection is built on every call, so each structure owns its own
                ' list.
                template.Fields = Me.GetTemplateFieldCollection
                ' Ties the template to m_Version declared at the top of the class.
                template.Version = m_Version
                ' Passes the caller's assembly name, the book info, a description and the
                ' template.
                result = New CLS_BookStructure(AssemblyName, BookInfo, "Recibos de nómina", template)

            Catch ex As Exception
                ' Unlike GetTemplateFieldCollection, keeps the original exception as
                ' InnerException.
                Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
            End Try
            ' Reached only after a successful build.
            Return result
        End Function
    End Class
End Namespace
