Imports System.Reflection
Imports System.Xml
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

Namespace BusinessLayer
    ''' <summary>
    ''' The payroll receipts (gRecibos): one book row per perception or deduction of each payroll
    ''' complement, with the receipt's header values repeated on every row.
    ''' </summary>
    Public Class CLS_ReciboBAL
        Inherits CLS_ReciboDAL

        Public Const m_Version As String = "1.0.0.0"

        ''' <summary>The Nomina nodes of the complement nodes, or of the file when Any is empty.</summary>
        Private Shared Function NominaNodes(XmlPath As String, Any As IEnumerable(Of XmlElement)) As List(Of XElement)
            Dim roots As IEnumerable(Of XElement) = If(Any IsNot Nothing AndAlso Any.Any, Any.Select(Function(e) XElement.Parse(e.OuterXml)), {XElement.Load(XmlPath)})
            Return roots.SelectMany(Function(e) e.DescendantsAndSelf.Where(Function(x) x.Name.LocalName = "Nomina")).ToList
        End Function

        Private Shared Function Child(Node As XElement, Name As String) As XElement
            Return Node?.Elements.FirstOrDefault(Function(x) x.Name.LocalName = Name)
        End Function

        ''' <summary>The attributes of the Nomina node with its Receptor's and Emisor's (Emisor Curp as EmisorCurp, Antigüedad as Antiguedad).</summary>
        Private Shared Function Values(Nomina As XElement) As Dictionary(Of String, String)
            Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each e In {Nomina, Child(Nomina, "Receptor"), Child(Nomina, "Emisor")}.Where(Function(x) x IsNot Nothing)
                For Each a In e.Attributes.Where(Function(x) Not x.IsNamespaceDeclaration)
                    Dim k As String = If(e.Name.LocalName = "Emisor" AndAlso a.Name.LocalName.ToUpper = "CURP", "EmisorCurp", a.Name.LocalName.Replace("ü", "u"))
                    If Not d.ContainsKey(k) Then d(k) = a.Value
                Next
            Next
            Return d
        End Function

        ''' <summary>The receipt rows of one Nomina node in a new (unsaved) gRecibos dataset.</summary>
        Private Function NominaDataSet(Nomina As XElement, Comprobante As cfdv3_2.Comprobante, UUID As String) As CLS_BookDataset
            Dim ds As New CLS_BookDataset(BookName, "1 > 2", Nothing, ConnectionString)
            Dim head As Dictionary(Of String, String) = Values(Nomina)
            head("ClaveNomina") = UUID.Replace("-", "")
            head("RFC") = Comprobante?.Receptor?.rfc : head("RazonSocial") = Comprobante?.Receptor?.nombre
            head("Serie") = Comprobante?.serie : head("Folio") = Comprobante?.folio : head("Moneda") = Comprobante?.Moneda
            Dim lines = Nomina.Descendants.Where(Function(x) x.Name.LocalName = "Percepcion" OrElse x.Name.LocalName = "Deduccion").ToList
            For Each l In If(lines.Count = 0, New List(Of XElement) From {Nothing}, lines)
                Dim v As New Dictionary(Of String, String)(head, StringComparer.OrdinalIgnoreCase)
                If l IsNot Nothing Then
                    For Each a In l.Attributes : v(If(a.Name.LocalName = "Importe", "DeduccionImporte", a.Name.LocalName)) = a.Value : Next
                    v("TipoPercepcion_Deduccion") = l.Name.LocalName.Substring(0, 1)
                End If
                Dim r As DataRow = ds.HeaderTable.NewRow
                For Each c As DataColumn In ds.HeaderTable.Columns
                    If v.ContainsKey(c.ColumnName) AndAlso Not String.IsNullOrEmpty(v(c.ColumnName)) Then r(c) = v(c.ColumnName)
                Next
                ds.HeaderTable.Rows.Add(r)
            Next
            Return ds
        End Function

        ''' <summary>The receipt rows of the first payroll complement (1.1) of the CFDI.</summary>
        Public Function GetNominaBookDataSet(XmlPath As String, Comprobante As cfdv3_2.Comprobante, UUID As String) As CLS_BookDataset
            Return NominaDataSet(NominaNodes(XmlPath, Comprobante?.Complemento?.Any).First, Comprobante, UUID)
        End Function

        ''' <summary>One dataset per payroll complement (1.2 allows several).</summary>
        Public Function GetNomina12BookDataSet_List(XmlPath As String, Comprobante As cfdv3_2.Comprobante, UUID As String) As List(Of CLS_BookDataset)
            Return NominaNodes(XmlPath, Comprobante?.Complemento?.Any).Select(Function(n) NominaDataSet(n, Comprobante, UUID)).ToList
        End Function

        ''' <summary>Stores the receipts of the CFDI file; RazonSocial gets the issuer's name. Returns the ClaveNomina.</summary>
        Public Function Save(XmlPath As String, Comprobante As cfdv3_2.Comprobante, ByRef RazonSocial As String, UUID As String) As String
            RazonSocial = Comprobante?.Emisor?.nombre
            For Each ds In GetNomina12BookDataSet_List(XmlPath, Comprobante, UUID)
                ds.Update()
            Next
            Return UUID.Replace("-", "")
        End Function

        ''' <summary>Stores the payments of a payment-complement XML text, linked to the CFDI ComprobanteId (its gMaestra record, also as OperacionId).</summary>
        Public Sub Save3_3Pagos(XML As String, ComprobanteId As Integer, ConnectionString As String, Is_eFact_ReceivedCFD As Boolean)
            Dim bal As New CLS_ComplementosPagosBAL
            For Each p In bal.GetListPagosFromXML(XML, False)
                p.ComprobanteId = ComprobanteId : p.OperacionId = ComprobanteId
                Dim id As Integer = bal.Insert2(p, ConnectionString)
                For Each d In p.Documentos : d.OperacionId = id : bal.Insert3(d, ConnectionString) : Next
                For Each i In p.Impuestos
                    i.OperacionId = id : bal.Insert4(i, ConnectionString)
                    For Each r In i.Retenciones : r.OperacionId = id : bal.Insert5(r, ConnectionString) : Next
                    For Each t In i.Traslados : t.OperacionId = id : bal.Insert6(t, ConnectionString) : Next
                Next
            Next
        End Sub

        ''' <summary>Copies the payroll's FechaPago, PeriodicidadPago and TipoNomina onto the gMaestra row (1.1 complement).</summary>
        Public Sub FillgMaestraObjectWithRecibo(gMaestra As CLS_gMaestraInfo, XmlPath As String)
            Dim v As Dictionary(Of String, String) = Values(NominaNodes(XmlPath, Nothing).First)
            If v.ContainsKey("FechaPago") Then gMaestra.FechaPago = CDate(v("FechaPago"))
            If v.ContainsKey("PeriodicidadPago") Then gMaestra.PeriodicidadPago = v("PeriodicidadPago")
            If v.ContainsKey("TipoNomina") Then gMaestra.TipoNomina = v("TipoNomina")
        End Sub

        ''' <summary>The same for a 1.2 complement (PeriodicidadPago is on its Receptor).</summary>
        Public Sub FillgMaestraObjectWithRecibo12(gMaestra As CLS_gMaestraInfo, XmlPath As String)
            FillgMaestraObjectWithRecibo(gMaestra, XmlPath)
        End Sub

        ''' <summary>The payroll Emisor and Receptor of the complement nodes.</summary>
        Public Function CreateReceptorNominaObject(Any As IEnumerable(Of XmlElement)) As CFDLib.Entities.Complementos.Nomina12.NominaEntity
            Dim n As XElement = NominaNodes(Nothing, Any).First, v As Dictionary(Of String, String) = Values(n)
            Dim result As New CFDLib.Entities.Complementos.Nomina12.NominaEntity
            For Each p As PropertyInfo In result.Receptor.GetType.GetProperties
                Dim k As String = p.Name.Replace("ü", "u")
                If v.ContainsKey(k) Then p.SetValue(result.Receptor, CompilerServices.Conversions.ChangeType(v(k), p.PropertyType))
            Next
            result.Emisor.RegistroPatronal = Child(n, "Emisor")?.Attribute("RegistroPatronal")?.Value
            Return result
        End Function

        ''' <summary>The payroll of a CFDI file: receptor, perceptions, deductions, overtime and disabilities.</summary>
        Public Function GetNominaObject(XmlPath As String) As CFDLib.Entities.NominaEntity
            Dim n As XElement = NominaNodes(XmlPath, Nothing).First
            Dim nodes = Function(name As String) n.Descendants.Where(Function(x) x.Name.LocalName = name)
            Dim a = Function(x As XElement, name As String) x.Attribute(name)?.Value
            Dim result As New CFDLib.Entities.NominaEntity With {.Receptor = CreateReceptorNominaObject({New XmlDocument With {.InnerXml = n.ToString}.DocumentElement}).Receptor}
            result.PercepcionesEntity.PersepcionEntity.AddRange(nodes("Percepcion").Select(Function(x) New CFDLib.Entities.PercepcionEntity With {.Clave = a(x, "Clave"), .Concepto = a(x, "Concepto")}))
            result.DeduccionesEntity.DeduccionEntity.AddRange(nodes("Deduccion").Select(Function(x) New CFDLib.Entities.DeduccionEntity With {.Clave = a(x, "Clave"), .Concepto = a(x, "Concepto")}))
            result.HorasExtraEntity.AddRange(nodes("HorasExtra").Select(Function(x) New CFDLib.Entities.HoraExtraEntity With {.TipoHoras = a(x, "TipoHoras")}))
            result.IncapacidadEntity.AddRange(nodes("Incapacidad").Select(Function(x) New CFDLib.Entities.IncapacidadEntity With {.TipoIncapacidad = a(x, "TipoIncapacidad")}))
            Return result
        End Function

        ''' <summary>The gRecibos book: one field per CLS_ReciboInfo.FieldNames constant, typed from its property.</summary>
        Public Function GetBookStructure(AssemblyName As String) As CLS_BookStructure
            Dim specs As New List(Of String)
            For Each f In GetType(CLS_ReciboInfo.FieldNames).GetFields.Where(Function(x) x.Name <> "Id")
                Dim t As Type = GetType(CLS_ReciboInfo).GetProperty(f.Name).PropertyType
                specs.Add($"{f.GetValue(Nothing)}:{If(t Is GetType(String), "TEXTO:250", If(t Is GetType(Date), "FECHA:20", If(t Is GetType(Boolean), "SINO:1", "NUMERO:100")))}")
            Next
            Return NewBookStructure(AssemblyName, m_BookName, "Recibos de nómina", m_Version, AddFields(New CLS_Template_Field_Collection, specs.ToArray))
        End Function
    End Class
End Namespace
