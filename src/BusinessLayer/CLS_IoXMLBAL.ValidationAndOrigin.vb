' Loads a CFDI XML file into the shared ActualDataSet and decides whether the document is a
' payroll receipt, a customer document or a supplier document. It makes that choice by comparing
' the emitter and receiver RFCs with the company list and with the company record. It also pulls
' local taxes out of the implocal:ImpuestosLocales complement into the entity objects, and moves
' processed files into an output folder. IsValid fills ActualDataSet and FacturakInfo, and the
' origin methods and the IsFactrua/IsValidaNet checks read those fields afterwards. The shared
' counter cont is only meaningful while the Tables_CollectionChanging handler is attached during
' IsValid's retry load.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Xml
Imports System.IO
Imports System.Data
Imports System.Runtime.InteropServices.Marshal
Imports System.Drawing.Imaging
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.cfdv3_2
Imports ThoughtWorks.QRCode.Codec
Imports System.Windows.Forms
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer


Namespace BusinessLayer

    Partial Public Class CLS_IoXMLBAL

        ''' <summary>
        ''' Handles CollectionChanging on a DataSet's table collection, which IsValid attaches only
        ''' for its second load attempt. When the table being added has the same name as a table
        ''' already in the collection, the existing table's first child relation is renamed. This
        ''' lets the relation built for the new table reuse the original name.
        ''' </summary>
        Public Shared Sub Tables_CollectionChanging(sender As Object, e As System.EventArgs)
            Dim args As System.ComponentModel.CollectionChangeEventArgs = CType(e, System.ComponentModel.CollectionChangeEventArgs)
            Dim tableCollection As DataTableCollection = CType(sender, DataTableCollection)
            Dim newTable As DataTable = CType(args.Element, DataTable)

            ' Incremented on every event the handler receives, so each rename gets a different
            ' suffix; IsValid resets it to 0 right before attaching the handler.
            cont = cont + 1

            If tableCollection.Contains(newTable.TableName) Then
                Dim Table As DataTable = tableCollection(newTable.TableName)
                If Table.ChildRelations.Count > 0 Then
                    Dim Relation As DataRelation = Table.ChildRelations(0)
                    ' Only the first child relation is renamed. For example, a relation
                    ' "Traslado_Traslados" with cont = 2 becomes "Traslado_Traslados2".
                    Relation.RelationName = Relation.RelationName & cont.ToString
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns True or throws; it never returns False. Side effects: it replaces ActualDataSet
        ''' with the parsed document and reloads FacturakInfo, and the GetComprobanteOrigen
        ''' overloads later depend on both.
        ''' </summary>
        Public Function IsValid(FullFileName As String) As Boolean
            Dim ComprobanteReader As StringReader
            Dim ComprobanteInfo As CLS_ComprobanteInfo = Nothing
            Try
                ComprobanteInfo = New CLS_ComprobanteInfo
                ' Turns the two-character sequences that UTF-8 ü and Ü become when read as
                ' single-byte text back into the letters, so the XML text and names carry the
                ' intended characters.
                ComprobanteInfo.CFDXML = ReadTextFile(FullFileName, Nothing).Replace("Ã¼", "ü").Replace("Ãœ", "Ü")
                If Not String.IsNullOrEmpty(ComprobanteInfo.CFDXML) Then
                    ' Both node removals run before the StringReader is created, so whatever they
                    ' leave in ComprobanteInfo.CFDXML is exactly what gets loaded into the
                    ' DataSet.
                    RemoveAddendaNode(ComprobanteInfo)
                    RemoveComplementosNode(ComprobanteInfo)

                    ComprobanteReader = New StringReader(ComprobanteInfo.CFDXML)
                    Try
                        ActualDataSet = New DataSet
                        ' The first attempt loads with no handler; if schema inference throws, the
                        ' Catch retries once with relation renaming enabled.
                        ActualDataSet.ReadXml(ComprobanteReader)
                    Catch ex As Exception
                        cont = 0
                        ' A fresh reader is required because the failed ReadXml has already
                        ' consumed the previous one; the DataSet is also recreated so no
                        ' half-built tables remain.
                        ComprobanteReader = New StringReader(ComprobanteInfo.CFDXML)
                        ActualDataSet = New DataSet
                        AddHandler ActualDataSet.Tables.CollectionChanging, AddressOf Tables_CollectionChanging
                        ' If this second load also fails, the exception goes to the outer Catch
                        ' and is rethrown from there.
                        ActualDataSet.ReadXml(ComprobanteReader)
                    End Try

                    ' The test rejects only a document that has a Receptor table but no Emisor
                    ' table; a document with an Emisor table, or with neither table, passes.
                    If Not ActualDataSet.Tables.Contains("Emisor") AndAlso ActualDataSet.Tables.Contains("Receptor") Then
                        Throw New Exception("Este documento no es valido.")
                    End If

                    Dim CompaniaBAL As New CLS_CompaniaBAL With {.ConnectionString = ConnectionString}
                    ' FacturakInfo holds the company whose Rfc the IsFactrua and IsValidaNet
                    ' checks use after comparing against the company list.
                    FacturakInfo = CompaniaBAL.GetCompaniaInfo
                Else
                    Throw New Exception("El archivo no contiene datos.")
                End If
            Catch ex As Exception
                ' Callers receive a plain Exception that carries only the original message,
                ' whatever the original exception type was.
                Throw New Exception(ex.Message)
            End Try
            Return True
        End Function

        ''' <summary>
        ''' The three file-based overloads load the file into the matching schema class (3.2, 2.2 or
        ''' 3.3) and delegate to the overload that takes the parsed Comprobante.
        ''' </summary>
        Public Function GetComprobanteOrigen(fullFileName As String) As String
            Dim Comprobante As cfdv3_2.Comprobante
            Comprobante = cfdv3_2.Comprobante.LoadFromFile(fullFileName)
            Return GetComprobanteOrigen(Comprobante)
        End Function

        Public Function GetComprobanteOrigen2_2(fullFileName As String) As String
            Dim Comprobante As cfdv2_2.Comprobante
            Comprobante = cfdv2_2.Comprobante.LoadFromFile(fullFileName)
            Return GetComprobanteOrigen2_2(Comprobante)
        End Function

        Public Function GetComprobanteOrigen3_3(fullFileName As String) As String
            Dim Comprobante As cfdv3_3.Comprobante
            Comprobante = cfdv3_3.Comprobante.LoadFromFile(fullFileName)
            Return GetComprobanteOrigen3_3(Comprobante)
        End Function

        ''' <summary>
        ''' Classification order: payroll first, then emitter, then receiver. If the company is a
        ''' party and the last DataSet loaded by IsValid holds a non-empty Nomina table, the result
        ''' is "Recibos de Nómina". Otherwise an emitter match gives "Clientes", which also wins
        ''' when the company is both emitter and receiver, and a receiver match gives "Proveedores".
        ''' With no match either way, it throws.
        ''' </summary>
        Public Function GetComprobanteOrigen3_3(Comprobante As cfdv3_3.Comprobante) As String
            Dim Origen As String
            Try
                ' Both checks run before branching, and each may call GetEntityObjects when
                ' CompanyList is Nothing.
                Dim EsEmisor As Boolean = IsFactrua3_3(Comprobante)
                Dim EsReceptor As Boolean = IsValidaNet3_3(Comprobante)
                ' A Nothing ActualDataSet, or one without rows in Nomina, simply skips the payroll
                ' case and does not throw.
                If (EsEmisor Or EsReceptor) AndAlso ActualDataSet IsNot Nothing AndAlso ActualDataSet.Tables.Contains("Nomina") AndAlso ActualDataSet.Tables("Nomina").Rows.Count > 0 Then
                    Origen = "Recibos de Nómina"
                ElseIf EsEmisor Then
                    Origen = "Clientes"
                ElseIf EsReceptor Then
                    Origen = "Proveedores"
                Else
                    Throw New Exception("Este comprobante no fue emitido por, ni para esta empresa.")
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return Origen
        End Function

        ''' <summary>
        ''' Same decision order as the 3.3 overload, using the 3.2 emitter and receiver checks.
        ''' </summary>
        Public Function GetComprobanteOrigen(Comprobante As cfdv3_2.Comprobante) As String
            Dim Origen As String
            Try
                Dim EsEmisor As Boolean = IsFactrua(Comprobante)
                Dim EsReceptor As Boolean = IsValidaNet(Comprobante)
                If (EsEmisor Or EsReceptor) AndAlso ActualDataSet IsNot Nothing AndAlso ActualDataSet.Tables.Contains("Nomina") AndAlso ActualDataSet.Tables("Nomina").Rows.Count > 0 Then
                    Origen = "Recibos de Nómina"
                ElseIf EsEmisor Then
                    Origen = "Clientes"
                ElseIf EsReceptor Then
                    Origen = "Proveedores"
                Else
                    Throw New Exception("Este comprobante no fue emitido por, ni para esta empresa.")
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return Origen
        End Function

        ''' <summary>
        ''' Same decision order again; its 2.2 checks always query GetEntityObjects instead of
        ''' reusing CompanyList.
        ''' </summary>
        Public Function GetComprobanteOrigen2_2(Comprobante As cfdv2_2.Comprobante) As String
            Dim Origen As String
            Try
                Dim EsEmisor As Boolean = IsFactrua2_2(Comprobante)
                Dim EsReceptor As Boolean = IsValidaNet2_2(Comprobante)
                If (EsEmisor Or EsReceptor) AndAlso ActualDataSet IsNot Nothing AndAlso ActualDataSet.Tables.Contains("Nomina") AndAlso ActualDataSet.Tables("Nomina").Rows.Count > 0 Then
                    Origen = "Recibos de Nómina"
                ElseIf EsEmisor Then
                    Origen = "Clientes"
                ElseIf EsReceptor Then
                    Origen = "Proveedores"
                Else
                    Throw New Exception("Este comprobante no fue emitido por, ni para esta empresa.")
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return Origen
        End Function

        ''' <summary>
        ''' True when the 3.2 emitter RFC matches a company in the list or FacturakInfo.Rfc. The
        ''' list is CompanyList when it is set, otherwise the result of GetEntityObjects.
        ''' String.Compare is case-sensitive here, so after trimming " AAA010101AAA " matches
        ''' "AAA010101AAA" but "aaa010101aaa" does not.
        ''' </summary>
        Private Function IsFactrua(Comprobante As cfdv3_2.Comprobante) As Boolean
            Dim CompConBAL As New CLS_ComConBAL
            Dim CompConList As New List(Of CLS_CompConInfo)
            CompConList = If(CompanyList IsNot Nothing, CompanyList, CompConBAL.GetEntityObjects)
            If CompConList IsNot Nothing Then
                For Each CompConInfo As CLS_CompConInfo In CompConList
                    If String.Compare(CompConInfo.RFC.Trim, Comprobante.Emisor.rfc.Trim) = 0 Then
                        Return True
                    End If
                Next
            End If

            ' Reached only when no list entry matched; FacturakInfo must already be loaded, which
            ' IsValid does.
            If (String.Compare(FacturakInfo.Rfc.Trim, Comprobante.Emisor.rfc.Trim) = 0) Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Same emitter test for 2.2 documents, except that it always fetches the list from
        ''' CLS_ComConBAL and never uses CompanyList.
        ''' </summary>
        Private Function IsFactrua2_2(Comprobante As cfdv2_2.Comprobante) As Boolean
            Dim CompConBAL As New CLS_ComConBAL
            Dim CompConList As New List(Of CLS_CompConInfo)
            CompConList = CompConBAL.GetEntityObjects
            If CompConList IsNot Nothing Then
                For Each CompConInfo As CLS_CompConInfo In CompConList
                    If String.Compare(CompConInfo.RFC.Trim, Comprobante.Emisor.rfc.Trim) = 0 Then
                        Return True
                    End If
                Next
            End If

            If (String.Compare(FacturakInfo.Rfc.Trim, Comprobante.Emisor.rfc.Trim) = 0) Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Same emitter test for 3.3 documents, reading the Rfc property of the 3.3 Emisor class.
        ''' </summary>
        Private Function IsFactrua3_3(Comprobante As cfdv3_3.Comprobante) As Boolean
            Dim CompConBAL As New CLS_ComConBAL
            Dim CompConList As New List(Of CLS_CompConInfo)
            CompConList = If(CompanyList IsNot Nothing, CompanyList, CompConBAL.GetEntityObjects)
            If CompConList IsNot Nothing Then
                For Each CompConInfo As CLS_CompConInfo In CompConList
                    If String.Compare(CompConInfo.RFC.Trim, Comprobante.Emisor.Rfc.Trim) = 0 Then
                        Return True
                    End If
                Next
            End If

            If (String.Compare(FacturakInfo.Rfc.Trim, Comprobante.Emisor.Rfc.Trim) = 0) Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Receiver counterpart of IsFactrua: it tests the 3.2 Receptor RFC against the same list
        ''' and then FacturakInfo.Rfc.
        ''' </summary>
        Private Function IsValidaNet(Comprobante As cfdv3_2.Comprobante) As Boolean
            Dim CompConBAL As New CLS_ComConBAL
            Dim CompConList As New List(Of CLS_CompConInfo)
            CompConList = If(CompanyList IsNot Nothing, CompanyList, CompConBAL.GetEntityObjects)
            If CompConList IsNot Nothing Then
                For Each CompConInfo As CLS_CompConInfo In CompConList
                    If String.Compare(CompConInfo.RFC.Trim, Comprobante.Receptor.rfc.Trim) = 0 Then
                        Return True
                    End If
                Next
            End If

            If (String.Compare(FacturakInfo.Rfc.Trim, Comprobante.Receptor.rfc.Trim) = 0) Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Receiver test for 2.2 documents; like IsFactrua2_2, it always queries GetEntityObjects.
        ''' </summary>
        Private Function IsValidaNet2_2(Comprobante As cfdv2_2.Comprobante) As Boolean
            Dim CompConBAL As New CLS_ComConBAL
            Dim CompConList As New List(Of CLS_CompConInfo)
            CompConList = CompConBAL.GetEntityObjects
            If CompConList IsNot Nothing Then
                For Each CompConInfo As CLS_CompConInfo In CompConList
                    If String.Compare(CompConInfo.RFC.Trim, Comprobante.Receptor.rfc.Trim) = 0 Then
                        Return True
                    End If
                Next
            End If

            If (String.Compare(FacturakInfo.Rfc.Trim, Comprobante.Receptor.rfc.Trim) = 0) Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Receiver test for 3.3 documents, with the same list choice as IsFactrua3_3.
        ''' </summary>
        Private Function IsValidaNet3_3(Comprobante As cfdv3_3.Comprobante) As Boolean
            Dim CompConBAL As New CLS_ComConBAL
            Dim CompConList As New List(Of CLS_CompConInfo)
            CompConList = If(CompanyList IsNot Nothing, CompanyList, CompConBAL.GetEntityObjects)
            If CompConList IsNot Nothing Then
                For Each CompConInfo As CLS_CompConInfo In CompConList
                    If String.Compare(CompConInfo.RFC.Trim, Comprobante.Receptor.Rfc.Trim) = 0 Then
                        Return True
                    End If
                Next
            End If

            If (String.Compare(FacturakInfo.Rfc.Trim, Comprobante.Receptor.Rfc.Trim) = 0) Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Copies the lodging tax rate and amount from the first implocal:TrasladosLocales element
        ''' of each ImpuestosLocales complement into gMaestraInfo. When several rows match, the last
        ''' one wins. If nothing matches, the fields keep their previous values.
        ''' </summary>
        Public Sub SetImpuestoISH(ByRef gMaestraInfo As CLS_gMaestraInfo, Comprobante As cfdv3_2.Comprobante)
            Dim Contador As Integer
            ' This loop makes Count + 1 passes over the same elements. Each pass assigns the same
            ' values, so the result equals one pass.
            For Contador = 0 To Comprobante.Complemento.Any.Count
                For Each Elemento As XmlElement In Comprobante.Complemento.Any
                    ' Name and GetElementsByTagName compare qualified names, so a match needs the
                    ' prefix to be exactly "implocal".
                    If Elemento.Name = "implocal:ImpuestosLocales" Then
                        If Elemento.GetElementsByTagName("implocal:TrasladosLocales").Count > 0 Then
                            Dim _temp As XmlNode = Elemento.GetElementsByTagName("implocal:TrasladosLocales").Item(0)
                            ' The element's outer XML is parsed as a standalone fragment. ReadXml
                            ' then infers a table whose columns come from that element's
                            ' attributes, and Tables(0) is that table.
                            Dim NodeReader As New XmlTextReader(_temp.OuterXml, XmlNodeType.Element, Nothing)
                            Dim ds As New DataSet()
                            ds.ReadXml(NodeReader)
                            Dim TrasladosLocalesTable As DataTable = ds.Tables(0)
                            For Each _row As DataRow In TrasladosLocalesTable.Rows
                                ' Matching ignores case and accepts either the short code or the
                                ' full tax name.
                                If _row("ImpLocTrasladado").ToString().ToUpper() = "ISH" OrElse _row("ImpLocTrasladado").ToString().ToUpper() = "IMPUESTO SOBRE HOSPEDAJE" Then
                                    ' Inferred columns hold text, so these conversions parse
                                    ' strings, and a value that is not numeric throws.
                                    gMaestraInfo.ISHPorcentaje = CType(_row("TasadeTraslado"), Double)
                                    gMaestraInfo.ISHImporte = CType(_row("Importe"), Double)
                                End If
                            Next
                        End If
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Same as the 3.2 overload, except that every TrasladosLocales element is read, not just
        ''' the first. The values from the last matching row across all of them remain.
        ''' </summary>
        Public Sub SetImpuestoISH(ByRef gMaestraInfo As CLS_gMaestraInfo, Comprobante As cfdv3_3.Comprobante)
            Dim Contador As Integer
            For Contador = 0 To Comprobante.Complemento.Any.Count
                For Each Elemento As XmlElement In Comprobante.Complemento.Any
                    If Elemento.Name = "implocal:ImpuestosLocales" Then
                        If Elemento.GetElementsByTagName("implocal:TrasladosLocales").Count > 0 Then
                            For Index As Integer = 0 To Elemento.GetElementsByTagName("implocal:TrasladosLocales").Count - 1
                                Dim _temp As XmlNode = Elemento.GetElementsByTagName("implocal:TrasladosLocales").Item(Index)
                                Dim NodeReader As New XmlTextReader(_temp.OuterXml, XmlNodeType.Element, Nothing)
                                Dim ds As New DataSet()
                                ds.ReadXml(NodeReader)
                                Dim TrasladosLocalesTable As DataTable = ds.Tables(0)
                                For Each _row As DataRow In TrasladosLocalesTable.Rows
                                    If _row("ImpLocTrasladado").ToString().ToUpper() = "ISH" OrElse _row("ImpLocTrasladado").ToString().ToUpper() = "IMPUESTO SOBRE HOSPEDAJE" Then
                                        gMaestraInfo.ISHPorcentaje = CType(_row("TasadeTraslado"), Double)
                                        gMaestraInfo.ISHImporte = CType(_row("Importe"), Double)
                                    End If
                                Next
                            Next
                        End If
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Builds one CLS_gRetencionesInfo per ISN row in the first RetencionesLocales element of
        ''' each ImpuestosLocales complement. Id is set to 0, and IdComprobante links the record to
        ''' its voucher. An invoice without such rows yields an empty list.
        ''' </summary>
        Public Function GetRetencionesLocales33(IdComprobante As Integer, Comprobante As cfdv3_3.Comprobante) As List(Of CLS_gRetencionesInfo)
            Try
                Dim gRetencionesList As New List(Of CLS_gRetencionesInfo)
                For Each Elemento As XmlElement In Comprobante.Complemento.Any
                    If Elemento.Name = "implocal:ImpuestosLocales" Then
                        If Elemento.GetElementsByTagName("implocal:RetencionesLocales").Count > 0 Then
                            Dim _temp As XmlNode = Elemento.GetElementsByTagName("implocal:RetencionesLocales").Item(0)
                            Dim NodeReader As New XmlTextReader(_temp.OuterXml, XmlNodeType.Element, Nothing)
                            Dim ds As New DataSet()
                            ds.ReadXml(NodeReader)
                            Dim RetencionesLocales As DataTable = ds.Tables(0)
                            For Each _row As DataRow In RetencionesLocales.Rows
                                Dim Impuesto As String = _row("ImpLocRetenido").ToString()
                                ' Unlike the traslados methods, this test does not upper-case the
                                ' value, so only the exact text "ISN" matches.
                                If Impuesto = "ISN" Then
                                    Dim gRetencionesInfo As New CLS_gRetencionesInfo
                                    gRetencionesInfo.Id = 0
                                    gRetencionesInfo.IdComprobante = IdComprobante
                                    gRetencionesInfo.impuesto = "ISN"
                                    gRetencionesInfo.importe = CDec(_row("Importe"))
                                    gRetencionesList.Add(gRetencionesInfo)
                                End If
                            Next
                        End If
                    End If
                Next
                Return gRetencionesList
            Catch ex As Exception
                ' Any failure, including an Importe that is missing or not numeric, is rethrown
                ' with the method name prefixed to the message.
                Throw New Exception(String.Format("GetRetencionesLocales33: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Collects sanitation-fee transfers from every TrasladosLocales element. Both the short
        ''' code and the full name are stored as "DERSAN".
        ''' </summary>
        Public Function GetTrasladosLocales33(IdComprobante As Integer, Comprobante As cfdv3_3.Comprobante) As List(Of CLS_gTrasladosInfo)
            Try
                Dim gTrasladosList As New List(Of CLS_gTrasladosInfo)
                For Each Elemento As XmlElement In Comprobante.Complemento.Any
                    If Elemento.Name = "implocal:ImpuestosLocales" Then
                        If Elemento.GetElementsByTagName("implocal:TrasladosLocales").Count > 0 Then
                            For Index As Integer = 0 To Elemento.GetElementsByTagName("implocal:TrasladosLocales").Count - 1
                                Dim _temp As XmlNode = Elemento.GetElementsByTagName("implocal:TrasladosLocales").Item(Index)
                                Dim NodeReader As New XmlTextReader(_temp.OuterXml, XmlNodeType.Element, Nothing)
                                Dim ds As New DataSet()
                                ds.ReadXml(NodeReader)
                                ' A fragment that produced no tables is skipped instead of failing
                                ' on Tables(0).
                                If ds.Tables IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                                    Dim TrasladosLocalesTable As DataTable = ds.Tables(0)
                                    For Each _row As DataRow In TrasladosLocalesTable.Rows
                                        Dim Impuesto As String = _row("ImpLocTrasladado").ToString().ToUpper()
                                        If Impuesto = "DERSAN" OrElse Impuesto = "DERECHO DE SANEAMIENTO" Then
                                            Dim gTrasladosInfo As New CLS_gTrasladosInfo
                                            gTrasladosInfo.Id = 0
                                            gTrasladosInfo.IdComprobante = IdComprobante
                                            gTrasladosInfo.impuesto = "DERSAN"
                                            ' When the Importe column is missing or null, the
                                            ' record is still added and importe keeps its default
                                            ' value.
                                            If TrasladosLocalesTable.Columns.Contains("Importe") AndAlso Not IsDBNull(_row("Importe")) Then
                                                gTrasladosInfo.importe = CDec(_row("Importe"))
                                            End If
                                            gTrasladosList.Add(gTrasladosInfo)
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    End If
                Next
                Return gTrasladosList
            Catch ex As Exception
                Throw New Exception(String.Format("GetTrasladosLocales33: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' 3.2 version of GetTrasladosLocales33 without its guards. It expects Tables(0) and an
        ''' Importe value to exist, so a missing one surfaces as the wrapped exception.
        ''' </summary>
        Public Function GetTrasladosLocales32(IdComprobante As Integer, Comprobante As cfdv3_2.Comprobante) As List(Of CLS_gTrasladosInfo)
            Try
                Dim gTrasladosList As New List(Of CLS_gTrasladosInfo)
                For Each Elemento As XmlElement In Comprobante.Complemento.Any
                    If Elemento.Name = "implocal:ImpuestosLocales" Then
                        If Elemento.GetElementsByTagName("implocal:TrasladosLocales").Count > 0 Then
                            For Index As Integer = 0 To Elemento.GetElementsByTagName("implocal:TrasladosLocales").Count - 1
                                Dim _temp As XmlNode = Elemento.GetElementsByTagName("implocal:TrasladosLocales").Item(Index)
                                Dim NodeReader As New XmlTextReader(_temp.OuterXml, XmlNodeType.Element, Nothing)
                                Dim ds As New DataSet()
                                ds.ReadXml(NodeReader)
                                Dim TrasladosLocalesTable As DataTable = ds.Tables(0)
                                For Each _row As DataRow In TrasladosLocalesTable.Rows
                                    Dim Impuesto As String = _row("ImpLocTrasladado").ToString().ToUpper()
                                    If Impuesto = "DERSAN" OrElse Impuesto = "DERECHO DE SANEAMIENTO" Then
                                        Dim gTrasladosInfo As New CLS_gTrasladosInfo
                                        gTrasladosInfo.Id = 0
                                        gTrasladosInfo.IdComprobante = IdComprobante
                                        gTrasladosInfo.impuesto = "DERSAN"
                                        gTrasladosInfo.importe = CDec(_row("Importe"))
                                        gTrasladosList.Add(gTrasladosInfo)
                                    End If
                                Next
                            Next
                        End If
                    End If
                Next
                Return gTrasladosList
            Catch ex As Exception
                Throw New Exception(String.Format("GetTrasladosLocales32: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Moves a processed file into OutputDirectory. The target is the given subfolder, or a
        ''' dated folder when none is given. If either path argument is empty, it returns without
        ''' doing anything.
        ''' </summary>
        Public Shared Sub Movexml(fullFileName As String, OutputDirectory As String, Optional OutputSubDirectory As String = "")
            Try
                If String.IsNullOrEmpty(OutputDirectory) OrElse String.IsNullOrEmpty(fullFileName) Then Return
                ' The file name is taken after the last backslash or forward slash.
                Dim strArrays() As String = fullFileName.Split("\"c, "/"c)
                Dim FileName As String = strArrays.Last
                Dim PathFolder As String
                If OutputSubDirectory.Trim = String.Empty Then
                    ' The folder name is "_" followed by the four-digit year, the two-digit month
                    ' and the two-digit day; day 5 of month 3 gives "_" + year + "0305".
                    PathFolder = Path.Combine(OutputDirectory, String.Format("_{2}{1}{0}", Now.Day.ToString.PadLeft(2, "0"c), Now.Month.ToString.PadLeft(2, "0"c), Now.Year))
                Else
                    PathFolder = Path.Combine(OutputDirectory, OutputSubDirectory)
                End If
                ' Creates the folder, and any missing parent folders, on first use.
                If Not Directory.Exists(PathFolder) Then
                    Directory.CreateDirectory(PathFolder)
                End If
                Dim OutputFullFileName As String = Path.Combine(PathFolder, FileName)
                ' If the source file is absent, nothing is moved and no error is raised.
                If File.Exists(fullFileName) Then
                    If File.Exists(OutputFullFileName) Then
                        ' File.Move does not overwrite, so an older file with the same name is
                        ' deleted first, and the newest copy replaces it.
                        File.Delete(OutputFullFileName)
                    End If
                    File.Move(fullFileName, OutputFullFileName)
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

    End Class
End Namespace
