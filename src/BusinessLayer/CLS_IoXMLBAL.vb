' Turns one invoice or withholding XML file into a DataRow shaped like the caller's table, and
' writes an import-log entry for it. GetXmlFileInfo strips addenda and complements from a copy of
' the text only to detect the version through a DataSet. It then fills the row from the matching
' typed class (2.2, 3.2 or 3.3), reading the invoice date and stamp data from ActualDataSet, which
' the caller must load from the same file beforehand. A failure marks the row IsValid = 2 with a
' message. The Finally block builds the log entry from the row, hands it back ByRef and saves it
' through CLS_BitacoraBAL.
#Region "Directivas"
Imports System
Imports System.IO
Imports System.Data
Imports System.Xml
Imports System.Web
Imports DevExpress.XtraEditors
Imports ImportCore
Imports Oracle.ManagedDataAccess.Client
Imports ThoughtWorks.QRCode.Codec
Imports ThoughtWorks.QRCode.Codec.Data
Imports ThoughtWorks.QRCode.Codec.Util
Imports Ionic.Zip
Imports LORVAVEX.MINETRA.CoreFoundation.Framework
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.Framework
Imports LORVAVEX.PROCNASA.BackgroundTask
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.Complementos
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.Multiempresa
#End Region ' Directivas

#Region "Namespace"

Namespace BusinessLayer

#End Region ' Namespace

#Region "Class"
    Partial Public Class CLS_IoXMLBAL

#Region "Atributos"
        ''' <summary>
        ''' GetXmlFileInfo reads the invoice date and the TimbreFiscalDigital data from here, not
        ''' from its own DataSet, so the caller must fill it from the same file first. If it is
        ''' Nothing, the resulting NullReferenceException is caught and the file is marked IsValid =
        ''' 2.
        ''' </summary>
        Public ActualDataSet As DataSet = Nothing
        Public dtRegimen As New DataTable
        ''' <summary>
        ''' Overwritten by each successful 3.2 or 3.3 load in GetXmlFileInfo. 2.2 files,
        ''' withholdings and failed loads leave it untouched, so it can still hold the previous
        ''' file's complement data.
        ''' </summary>
        Public ComplementoComercioExteriorInfoFile As List(Of CLS_ComercioExteriorInfo)
        ''' <summary>
        ''' Shared, so a single value is common to every instance of the class.
        ''' </summary>
        Public Shared cont As Integer = 0
        Public GuardarBitacora As Boolean = True
        Public XMLImportados As String = String.Empty
        Public XLMErrorImport As String = String.Empty
#End Region ' Atributos

#Region "Propiedades"
        Private m_ConnectionString As String
        ''' <summary>
        ''' Connection string used by the import log in GetXmlFileInfo. The constructor seeds it
        ''' from the global configuration; a value set afterwards applies to this instance only.
        ''' </summary>
        Public Property ConnectionString() As String
            Get
                Return m_ConnectionString
            End Get
            Set(ByVal Value As String)
                m_ConnectionString = Value
            End Set
        End Property
        Private m_IsWebImporting As Boolean
        ''' <summary>
        ''' When True, GetXmlFileInfo logs the event as a web import under an unknown user and
        ''' rethrows a failed file's message. When False, it logs under the global user's login.
        ''' </summary>
        Public Property IsWebImporting() As Boolean
            Get
                Return m_IsWebImporting
            End Get
            Set(ByVal Value As Boolean)
                m_IsWebImporting = Value
            End Set
        End Property

        Public Property FacturakInfo As CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_CompaniaInfo = New CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_CompaniaInfo()
        Public Property CompanyList As List(Of CLS_CompConInfo) = New List(Of CLS_CompConInfo)()
        Public Property ListXMLImport As List(Of String)
        Public Property ListXMLError As List(Of String)
        Public Property Callback As CLS_BackgroundCallBack
        Public Property KeepFiles As Boolean = False
        Public Property MoveFileXML As Boolean = False
        Public Property ShowRow As Boolean = True
        ''' <summary>
        ''' GetXmlFileInfo has a ByRef parameter with this name, which hides this property inside
        ''' that method, so its logging never reads or sets this value.
        ''' </summary>
        Public Property BitacoraInfo As CLS_BitacoraMultiempresa_Info
        Public Property BitacoraDetails As List(Of CLS_BitacoraMultiempresa_Info.detailsInfo)
#End Region ' Propiedades

#Region "Inicialización del objeto"
        ''' <summary>
        ''' Leaves ConnectionString as Nothing when the global system connection string is blank.
        ''' The helper instance created inside GetXmlFileInfo also runs this, so it gets the global
        ''' value, not the caller's.
        ''' </summary>
        Sub New()
            If Not String.IsNullOrWhiteSpace([GLOBAL].CONFIG.SystemConnectionString) Then
                ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
            End If
        End Sub
#End Region ' Inicialización del objeto

#Region "Métodos"

#Region "Parámetros de salida actualizados para validaciones estrictas de Timbrado"

#Region "Functions"

        ''' <summary>
        ''' Creates the row with dt.NewRow but never adds it to dt; the caller must do that. status
        ''' is copied to Cancelado, and TipoFecha picks which date drives Anio and Mes for 3.2 and
        ''' 3.3 files.
        ''' </summary>
        Public Overridable Function GetXmlFileInfo(ByVal TipoFecha As String, _
                                                   ByVal FilePath As String, _
                                                   ByVal ErrorPath As String, _
                                                   ByVal dt As DataTable, _
                                                   ByRef BitacoraInfo As CLS_BitacoraInfo, Optional ByVal status As Boolean = False) As DataRow

            Dim dr As DataRow = dt.NewRow()
            ' Uses this instance's connection string, so the log is written wherever the caller
            ' pointed it, which may differ from the global one.
            Dim oCLS_BitacoraBAL As New CLS_BitacoraBAL With {.ConnectionString = m_ConnectionString}
            Dim datFechaDocto As DateTime

            Dim oCLS_ComprobanteInfo As New CLS_ComprobanteInfo
            ' This repaired copy in CFDXML feeds only the DataSet used for version detection. The
            ' typed loaders below read the file again from disk.
            oCLS_ComprobanteInfo.CFDXML = ReadTextFile(FilePath, Nothing).Replace("Ã¼", "ü").Replace("Ãœ", "Ü")
            ' Both removals change oCLS_ComprobanteInfo.CFDXML, so they must run before the
            ' StringReader below captures that string.
            RemoveAddendaNode(oCLS_ComprobanteInfo)

            Dim oCLS_IoXMLBAL As New CLS_IoXMLBAL()
            oCLS_IoXMLBAL.RemoveComplementosNode(oCLS_ComprobanteInfo)

            Dim stringReader As New StringReader(oCLS_ComprobanteInfo.CFDXML)
            Dim ds As New DataSet()
            ' A parse failure is swallowed here. ds then has no Comprobante table (nor has a
            ' withholding document), so the last version check sends it to the 3.3 branch, where
            ' loading the file throws inside the next Try and the row is marked IsValid = 2.
            Try
                ds.ReadXml(stringReader)
            Catch ex As Exception
            End Try
            Try
                '----------------------------------------------
                'Módulo para la validación del archivo
                If Not IsValid(FilePath) Then
                    Return Nothing
                End If
                '----------------------------------------------
                If ds.Tables("Comprobante")?.Rows(0)("Version").ToString() = "2.2" Then
                    ' Closed by EndEdit in Finally, which runs whichever branch, or none, was
                    ' taken.
                    dr.BeginEdit()
                    dr("FullFileName") = FilePath
                    ' The name is the text after the last backslash or forward slash.
                    dr("FileName") = FilePath.Split("\"c, "/"c).Last()

                    Dim doc As XDocument = XDocument.Load(FilePath)

                    If doc IsNot Nothing Then
                        ' The root name is compared after ToUpper, so any casing of Retenciones
                        ' matches. For those files only Folio is filled, and IsValid, Version and
                        ' the amounts stay unset.
                        If String.Equals(doc.Root.Name.LocalName.ToUpper(), "RETENCIONES") Then

                            Dim Retenciones As cfdRetencionV1.Retenciones = cfdRetencionV1.Retenciones.LoadFromFile(FilePath)

                            dr("Folio") = Retenciones.FolioInt

                        Else

                            Dim tmpComprobante As New cfdv2_2.Comprobante
                            Try
                                tmpComprobante = cfdv2_2.Comprobante.LoadFromFile(FilePath)
                            Catch ex As Exception
                                ' Every load failure is replaced by this fixed text, so the
                                ' parser's own message never reaches ResultMessage or the log.
                                Throw New Exception("La estructura del archivo XML no es correcta")
                            End Try

                            ' A missing serie becomes an empty string so the Serie column receives
                            ' text rather than Nothing.
                            If tmpComprobante.serie Is Nothing Then
                                tmpComprobante.serie = String.Empty
                            End If

                            dr("Origen") = GetComprobanteOrigen2_2(FilePath)
                            dr("TipoComprobante") = tmpComprobante.tipoDeComprobante
                            dr("Serie") = tmpComprobante.serie

                            dr("Folio") = IIf(IsNothing(tmpComprobante.folio), "", tmpComprobante.folio)
                            ' A 2.2 file has no stamp, so FechaTimbrado repeats the invoice date,
                            ' and Anio and Mes follow it regardless of TipoFecha.
                            dr("FechaFacturacion") = ActualDataSet.Tables("Comprobante").Rows(0)("fecha")
                            dr("FechaTimbrado") = dr("FechaFacturacion")

                            dr("RFCEmisor") = tmpComprobante.Emisor.rfc
                            dr("RFCReceptor") = tmpComprobante.Receptor.rfc
                            dr("Subtotal") = tmpComprobante.subTotal
                            dr("Total") = tmpComprobante.total
                            ' Only the first transfer tax's amount becomes Iva, whatever tax it
                            ' is, and with no transfers Iva is 0. A Nothing Impuestos or Traslados
                            ' throws here and fails the file.
                            If tmpComprobante.Impuestos.Traslados.Count > 0 Then
                                dr("Iva") = tmpComprobante.Impuestos.Traslados(0).importe
                            Else : dr("Iva") = 0
                            End If

                            datFechaDocto = CType(dr("FechaFacturacion"), DateTime)

                            ' Stores the file text as ReadTextFile returns it, with addenda and
                            ' complements and without the ü/Ü repair applied to the detection
                            ' copy.
                            dr("Xml") = ReadTextFile(FilePath, Nothing)
                            dr("RazonSocialEmisor") = tmpComprobante.Emisor.nombre
                            dr("RazonSocialReceptor") = tmpComprobante.Receptor.nombre

                            dr("Anio") = datFechaDocto.Year
                            dr("Mes") = GetMonthName(datFechaDocto)
                            dr("Moneda") = IIf(Not String.IsNullOrEmpty(tmpComprobante.Moneda), tmpComprobante.Moneda, "")
                            dr("TipoCambio") = tmpComprobante.TipoCambio
                            dr("FormaDePago") = IIf(Not String.IsNullOrEmpty(tmpComprobante.formaDePago), tmpComprobante.formaDePago, "")
                            dr("MetodoDePago") = IIf(Not String.IsNullOrEmpty(tmpComprobante.metodoDePago), tmpComprobante.metodoDePago, "")


                            dr("IsValid") = 1
                            dr("Version") = 2.2
                            dr("Cancelado") = status

                        End If
                    End If

                End If

                If ds.Tables("Comprobante")?.Rows(0)("Version").ToString() = "3.2" Then
                    dr.BeginEdit()
                    dr("FullFileName") = FilePath
                    dr("FileName") = FilePath.Split("\"c, "/"c).Last()

                    Dim doc As XDocument = XDocument.Load(FilePath)

                    If doc IsNot Nothing Then
                        If String.Equals(doc.Root.Name.LocalName.ToUpper(), "RETENCIONES") Then

                            Dim Retenciones As cfdRetencionV1.Retenciones = cfdRetencionV1.Retenciones.LoadFromFile(FilePath)

                            dr("Folio") = Retenciones.FolioInt

                        Else

                            Dim tmpComprobante As New cfdv3_2.Comprobante
                            Try
                                tmpComprobante = cfdv3_2.Comprobante.LoadFromFile(FilePath)

                                ' An otherwise empty 3.3 Comprobante carries the 3.2 complement
                                ' nodes into GetComercioExterior, the same call the 3.3 branch
                                ' makes with its own object.
                                Dim oComprobante As New cfdv3_3.Comprobante
                                oComprobante.Complemento.Any = tmpComprobante.Complemento.Any
                                Dim objCLS_gMaestraDAL As New CLS_gMaestraDAL
                                ComplementoComercioExteriorInfoFile = objCLS_gMaestraDAL.GetComercioExterior(oComprobante)

                            Catch ex As Exception
                                Throw New Exception("La estructura del archivo XML no es correcta")
                            End Try

                            If tmpComprobante.serie Is Nothing Then
                                tmpComprobante.serie = String.Empty
                            End If

                            dr("Origen") = GetComprobanteOrigen(FilePath)
                            dr("TipoComprobante") = tmpComprobante.tipoDeComprobante
                            dr("Serie") = tmpComprobante.serie

                            dr("Folio") = IIf(IsNothing(tmpComprobante.folio), "", tmpComprobante.folio)


                            ' A 3.2 file without a TimbreFiscalDigital table in ActualDataSet
                            ' fails with IsValid = 2. Origen, TipoComprobante, Serie and Folio,
                            ' already written, stay in the row, and Origen reaches the log.
                            If ActualDataSet.Tables.Contains("TimbreFiscalDigital") Then
                                dr("FechaTimbrado") = Me.ActualDataSet.Tables("TimbreFiscalDigital").Rows(0)("FechaTimbrado")
                                dr("UUID") = ActualDataSet.Tables("TimbreFiscalDigital").Rows(0)("UUID")
                            Else
                                Throw New Exception("El XML no tiene Timbre Fiscal Digital")
                            End If

                            dr("FechaFacturacion") = ActualDataSet.Tables("Comprobante").Rows(0)("fecha")


                            dr("RFCEmisor") = tmpComprobante.Emisor.rfc
                            dr("RFCReceptor") = tmpComprobante.Receptor.rfc
                            dr("Subtotal") = tmpComprobante.subTotal
                            dr("Total") = tmpComprobante.total
                            If tmpComprobante.Impuestos.Traslados.Count > 0 Then
                                dr("Iva") = tmpComprobante.Impuestos.Traslados(0).importe
                            Else : dr("Iva") = 0
                            End If

                            ' Only this assignment is guarded. A missing Retencion column or a
                            ' failing read leaves Retencion unset instead of failing the file.
                            Try
                                dr("Retencion") = tmpComprobante.Impuestos.totalImpuestosRetenidos
                            Catch ex As Exception

                            End Try

                            ' String.Compare is case-sensitive, so only the exact text "Fecha de
                            ' Timbrado", Nothing or "" selects the stamp date; any other text
                            ' selects the invoice date. Example: an invoice made at 23:50 on a
                            ' month's last day and stamped at 00:05 the next day gets the later
                            ' month with the stamp date and the earlier month otherwise.
                            If String.Compare(TipoFecha, "Fecha de Timbrado") = 0 Then
                                datFechaDocto = CType(dr("FechaTimbrado"), DateTime)
                            ElseIf String.IsNullOrEmpty(TipoFecha) Then
                                datFechaDocto = CType(dr("FechaTimbrado"), DateTime)
                            Else
                                datFechaDocto = CType(dr("FechaFacturacion"), DateTime)
                            End If


                            dr("Xml") = ReadTextFile(FilePath, Nothing)
                            dr("RazonSocialEmisor") = tmpComprobante.Emisor.nombre
                            dr("RazonSocialReceptor") = tmpComprobante.Receptor.nombre

                            dr("Anio") = datFechaDocto.Year
                            dr("Mes") = GetMonthName(datFechaDocto)
                            dr("Moneda") = IIf(Not String.IsNullOrEmpty(tmpComprobante.Moneda), tmpComprobante.Moneda, "")
                            dr("TipoCambio") = tmpComprobante.TipoCambio
                            dr("FormaDePago") = IIf(Not String.IsNullOrEmpty(tmpComprobante.formaDePago), tmpComprobante.formaDePago, "")
                            dr("MetodoDePago") = IIf(Not String.IsNullOrEmpty(tmpComprobante.metodoDePago), tmpComprobante.metodoDePago, "")

                            dr("IsValid") = 1
                            dr("Version") = 3.2
                            dr("Cancelado") = status

                        End If
                    End If
                End If

                ' Files whose version is neither 2.2, 3.2 nor 3.3 match no branch. Outside web
                ' imports they return a row holding only IdBitacora, and the log entry uses the
                ' fallback texts.
                If Not ds.Tables.Contains("Comprobante") OrElse ds.Tables("Comprobante").Rows(0)("Version").ToString() = "3.3" Then 'Inicia Comprobante 3.3

                    dr.BeginEdit()
                    dr("FullFileName") = FilePath
                    dr("FileName") = FilePath.Split("\"c, "/"c).Last()

                    Dim doc As XDocument = XDocument.Load(FilePath)

                    If doc IsNot Nothing Then
                        If String.Equals(doc.Root.Name.LocalName.ToUpper(), "RETENCIONES") Then

                            Dim Retenciones As cfdRetencionV1.Retenciones = cfdRetencionV1.Retenciones.LoadFromFile(FilePath)

                            dr("Folio") = Retenciones.FolioInt

                        Else

                            Dim tmpComprobante As New cfdv3_3.Comprobante
                            Try
                                tmpComprobante = cfdv3_3.Comprobante.LoadFromFile(FilePath)

                                Dim objCLS_gMaestraDAL As New CLS_gMaestraDAL
                                ComplementoComercioExteriorInfoFile = objCLS_gMaestraDAL.GetComercioExterior(tmpComprobante)


                            Catch ex As Exception
                                Throw New Exception("La estructura del archivo XML no es correcta")
                            End Try

                            If tmpComprobante.Serie Is Nothing Then
                                tmpComprobante.Serie = String.Empty
                            End If

                            dr("Origen") = GetComprobanteOrigen3_3(FilePath)
                            dr("TipoComprobante") = tmpComprobante.TipoDeComprobante
                            dr("Serie") = tmpComprobante.Serie

                            dr("Folio") = IIf(IsNothing(tmpComprobante.Folio), "", tmpComprobante.Folio)


                            If ActualDataSet.Tables.Contains("TimbreFiscalDigital") Then
                                dr("FechaTimbrado") = Me.ActualDataSet.Tables("TimbreFiscalDigital").Rows(0)("FechaTimbrado")
                                dr("UUID") = ActualDataSet.Tables("TimbreFiscalDigital").Rows(0)("UUID")
                            Else
                                Throw New Exception("El XML no tiene Timbre Fiscal Digital")
                            End If

                            dr("FechaFacturacion") = ActualDataSet.Tables("Comprobante").Rows(0)("fecha")


                            dr("RFCEmisor") = tmpComprobante.Emisor.Rfc
                            dr("RFCReceptor") = tmpComprobante.Receptor.Rfc
                            dr("Subtotal") = tmpComprobante.SubTotal
                            dr("Total") = tmpComprobante.Total


                            ' Iva starts at 0 and adds the Importe of every transfer whose
                            ' Impuesto is "002", ignoring other codes. Example: transfers 002 for
                            ' 16.00 and 8.00 plus 003 for 5.00 give Iva = 24.00. A missing
                            ' Impuestos or Traslados leaves 0.
                            dr("Iva") = 0

                            If Not tmpComprobante.Impuestos Is Nothing Then
                                If Not tmpComprobante.Impuestos.Traslados Is Nothing Then
                                    If tmpComprobante.Impuestos.Traslados.Count > 0 Then
                                        For Each trasladoImp As cfdv3_3.ComprobanteImpuestosTraslado In tmpComprobante.Impuestos.Traslados
                                            Dim _impuesto As String = trasladoImp.Impuesto
                                            Select Case _impuesto
                                                Case "002"
                                                    dr("Iva") += trasladoImp.Importe
                                            End Select
                                        Next
                                    End If
                                End If
                            End If

                            ' Checking both the column and Impuestos means a table without
                            ' Retencion, or a file without taxes, leaves the column unset rather
                            ' than failing.
                            If dr.Table.Columns.Contains("Retencion") AndAlso tmpComprobante.Impuestos IsNot Nothing Then
                                dr("Retencion") = tmpComprobante.Impuestos.TotalImpuestosRetenidos
                            End If


                            Try
                                tmpComprobante = cfdv3_3.Comprobante.LoadFromFile(FilePath)
                            Catch ex As Exception
                                Throw New Exception("La estructura del archivo XML no es correcta")
                            End Try

                            If tmpComprobante.Serie Is Nothing Then
                                tmpComprobante.Serie = String.Empty
                            End If

                            dr("Origen") = GetComprobanteOrigen3_3(FilePath)
                            dr("TipoComprobante") = tmpComprobante.TipoDeComprobante
                            dr("Serie") = tmpComprobante.Serie

                            dr("Folio") = IIf(IsNothing(tmpComprobante.Folio), "", tmpComprobante.Folio)


                            If ActualDataSet.Tables.Contains("TimbreFiscalDigital") Then
                                dr("FechaTimbrado") = Me.ActualDataSet.Tables("TimbreFiscalDigital").Rows(0)("FechaTimbrado")
                                dr("UUID") = ActualDataSet.Tables("TimbreFiscalDigital").Rows(0)("UUID")
                            Else
                                Throw New Exception("El XML no tiene Timbre Fiscal Digital")
                            End If

                            dr("FechaFacturacion") = ActualDataSet.Tables("Comprobante").Rows(0)("fecha")


                            dr("RFCEmisor") = tmpComprobante.Emisor.Rfc
                            dr("RFCReceptor") = tmpComprobante.Receptor.Rfc
                            dr("Subtotal") = tmpComprobante.SubTotal
                            dr("Total") = tmpComprobante.Total

                            If String.Compare(TipoFecha, "Fecha de Timbrado") = 0 Then
                                datFechaDocto = CType(dr("FechaTimbrado"), DateTime)
                            ElseIf String.IsNullOrEmpty(TipoFecha) Then
                                datFechaDocto = CType(dr("FechaTimbrado"), DateTime)
                            Else
                                datFechaDocto = CType(dr("FechaFacturacion"), DateTime)
                            End If

                            dr("Xml") = ReadTextFile(FilePath, Nothing)
                            dr("RazonSocialEmisor") = tmpComprobante.Emisor.Nombre
                            dr("RazonSocialReceptor") = tmpComprobante.Receptor.Nombre

                            dr("Anio") = datFechaDocto.Year
                            dr("Mes") = GetMonthName(datFechaDocto)
                            dr("Moneda") = IIf(Not String.IsNullOrEmpty(tmpComprobante.Moneda), tmpComprobante.Moneda, "")
                            dr("TipoCambio") = tmpComprobante.TipoCambio
                            ' The 3.3 FormaPago and MetodoPago values go into the FormaDePago and
                            ' MetodoDePago columns, so 2.2, 3.2 and 3.3 rows share these columns.
                            dr("FormaDePago") = IIf(Not String.IsNullOrEmpty(tmpComprobante.FormaPago), tmpComprobante.FormaPago, "")
                            dr("MetodoDePago") = IIf(Not String.IsNullOrEmpty(tmpComprobante.MetodoPago), tmpComprobante.MetodoPago, "")

                            dr("IsValid") = 1
                            dr("Version") = 3.3
                            dr("Cancelado") = status
                        End If
                    End If
                End If 'termina comprobante 3.3


            Catch ex As Exception

                ' The message goes into the row and, through the ByRef parameter, into the
                ' caller's BitacoraInfo, which is created here if the caller passed Nothing.
                dr("ResultMessage") = ex.Message()
                dr("IsValid") = 2

                If BitacoraInfo Is Nothing Then
                    BitacoraInfo = New CLS_BitacoraInfo()
                End If
                BitacoraInfo.Message = ex.Message
            Finally
                dr.EndEdit()

                ' Checked again because a successful or early-returning run never entered the
                ' Catch. Being ByRef, the instance created here is the one the caller receives.
                If BitacoraInfo Is Nothing Then
                    BitacoraInfo = New CLS_BitacoraInfo()
                End If

                ' Each log field falls back to fixed text while its row column is still DBNull, as
                ' after an IsValid rejection, so the entry is still written for files that
                ' produced no data.
                BitacoraInfo.FileName = CType(IIf(Not IsDBNull(dr("FileName")), dr("FileName"), "Archivo Invalido"), String)
                ' FechaImportacion and FechaDeEvento both get today's date with the time dropped.
                BitacoraInfo.FechaImportacion = Now.Date
                BitacoraInfo.XML = CType(IIf(Not IsDBNull(dr("Xml")), dr("Xml"), "No se reconoce como archivo válido."), String)
                BitacoraInfo.FullFileName = CType(IIf(Not IsDBNull(dr("FullFileName")), dr("FullFileName"), "Archivo Invalido"), String)
                BitacoraInfo.Origen = CType(IIf(Not IsDBNull(dr("Origen")), dr("Origen"), "Desconocido"), String)

                BitacoraInfo.FechaDeEvento = Now.Date

                If IsWebImporting Then
                    BitacoraInfo.Usuario = "Desconocido"
                    BitacoraInfo.Evento = "Importación Web"

                    ' Throwing from Finally skips the save and the IdBitacora assignment below, so
                    ' the log entry is saved before the throw. A web caller therefore gets the
                    ' exception, not the row.
                    If dr("IsValid") = 2 Then
                        If Not IsDBNull(dr("ResultMessage")) AndAlso Not String.IsNullOrEmpty(CType(dr("ResultMessage"), String)) Then
                            oCLS_BitacoraBAL.Save(BitacoraInfo)
                            Throw New Exception(CType(dr("ResultMessage"), String))
                        End If
                    End If
                Else
                    ' Desktop imports read the global user's Login here, so that user object must
                    ' be set.
                    BitacoraInfo.Usuario = [GLOBAL].gUsuario.Login
                    BitacoraInfo.Evento = "Importación"
                End If

                ' The id returned by Save becomes IdBitacora, which links the returned row to its
                ' log entry.
                dr("IdBitacora") = oCLS_BitacoraBAL.Save(BitacoraInfo)

            End Try

            ' On success the row has IsValid = 1; after a caught failure it has IsValid = 2 with
            ' ResultMessage. Either way it is still detached from dt.
            Return dr

        End Function

#End Region ' Functions

#End Region

#End Region ' Métodos

    End Class
#End Region ' Class
End Namespace
