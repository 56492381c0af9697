' Stands in for the maker's bulk import library (ImportCore): its loader reads CFDI files into the gMaestra, gBitacora and ResumeImport tables.
Imports System.IO
Imports System.Xml.Linq
Imports ImportCore.Import
Imports LORVAVEX.PROCNASA.DataAccess

Namespace ImportCore.Import

    Public Class TypesEnums
        Public Enum TypeImport
            Xml
        End Enum
    End Class

    ''' <summary>Progress of an import, shown by the host's screens.</summary>
    Public Class ImportMessagesDto
        Public Property Title As String
        Public Property Total As Integer
    End Class

    ''' <summary>A grouping of CFDI by origin and type.</summary>
    Public Class AroupingsDto
        Public Property Id As Integer
        Public Property Name As String
        Public Property Source As String
        Public Property TypeCFDI As String
    End Class

    ''' <summary>The empty tables the loader fills (columns as Name or Name:Type).</summary>
    Public Class TablesSchemas
        Public Shared Function gMaestra() As DataTable
            Return Table("gMaestra", "NUM_DOC:Int32", "UUID", "Version", "Serie", "Folio", "FechaFacturacion:DateTime", "FechaTimbrado:DateTime", "RFCEmisor", "RazonSocialEmisor",
                         "RFCReceptor", "RazonSocialReceptor", "TipoComprobante", "Moneda", "Subtotal:Double", "Total:Double", "Origen", "Sucursal:Int32", "Xml")
        End Function

        Public Shared Function gBitacora() As DataTable
            Return Table("gBitacora", "NUM_DOC:Int32", "IdgMaestra", "Evento", "FechaDeEvento:DateTime", "FileName", "FullFileName", "Message", "Origen")
        End Function

        Public Shared Function ResumenImport() As DataTable
            Return Table("ResumeImport", "FileName", "UUID", "Resultado", "Mensaje")
        End Function

        Private Shared Function Table(Name As String, ParamArray Columns() As String) As DataTable
            Dim dt As New DataTable(Name)
            For Each c As String In Columns
                Dim p() As String = c.Split(":"c)
                dt.Columns.Add(p(0), If(p.Length > 1, Type.GetType("System." & p(1)), GetType(String)))
            Next
            Return dt
        End Function
    End Class

End Namespace

Namespace ImportCore.Loader

    ''' <summary>What and how to import.</summary>
    Public Class LoaderSettingsDto
        Public Property ImportType As TypesEnums.TypeImport
        Public Property Overwrite As Boolean
        Public Property IdSolicitud As String
        Public Property SolicitudId As Integer
        Public Property Clients As Boolean
        Public Property Suppliers As Boolean
        Public Property Employees As Boolean
        Public Property Products As Boolean
        Public Property ProductSuppliers As Boolean
        Public Property ProductEmployees As Boolean
        Public Property KeepFiles As Boolean
        Public Property FolderErrorsDefault As String
        Public Property TipoFecha As String
        Public Property RFCCompany As String
        Public Property Aroupings As List(Of AroupingsDto)
        Public Property User As String
    End Class

    ''' <summary>
    ''' Reads CFDI files into a DataSet: one gMaestra row per stamped CFDI of the company (NUM_DOC numbered 1, 2 ... in
    ''' the batch), one gBitacora and one ResumeImport row per file. UUIDs already in the key table are listed in
    ''' dtUUIDsExistentes (NUM_DOC, UUID) and imported again when overwriting, else reported as duplicates.
    ''' Additional books (clients, suppliers, products) are not derived: GetDsAditionals gives an empty DataSet.
    ''' </summary>
    Public Class LoaderDataSet
        Private ReadOnly m_ConnectionString As String
        Private m_Settings As New LoaderSettingsDto
        Private m_KeyConnection, m_KeyTable, m_KeyField As String

        Public Property IdSucursal As Integer
        ''' <summary>Files read in earlier batches.</summary>
        Public Property Counter As Integer
        Public Property ImportMessage As ImportMessagesDto
        Public Property dtUUIDsExistentes As DataTable

        Public Sub New(ConnectionString As String)
            m_ConnectionString = ConnectionString
        End Sub

        Public Sub SetConfigImport(Settings As LoaderSettingsDto)
            m_Settings = Settings
        End Sub

        ''' <summary>The table and key column whose existing values mark a file as already imported.</summary>
        Public Sub SetLoaderQuery(ConnectionString As String, TableName As String, KeyField As String)
            m_KeyConnection = ConnectionString : m_KeyTable = TableName : m_KeyField = KeyField
        End Sub

        Public Sub InitConfig()
            dtUUIDsExistentes = Nothing
        End Sub

        Public Function GetDsAditionals() As DataSet
            Return New DataSet
        End Function

        Public Function Load(Files As List(Of String)) As DataSet
            Dim ds As New DataSet
            Dim gm As DataTable = TablesSchemas.gMaestra(), bit As DataTable = TablesSchemas.gBitacora(), res As DataTable = TablesSchemas.ResumenImport()
            ds.Tables.AddRange({bit, gm, res})
            Dim existing As DataTable = SqlHelper.ExecuteDatatable($"SELECT NUM_DOC, {m_KeyField} FROM {m_KeyTable} WHERE NUM_DOC > 0", If(m_KeyConnection, m_ConnectionString))
            dtUUIDsExistentes = existing.Clone
            If ImportMessage IsNot Nothing Then ImportMessage.Title = "Leyendo archivos..."
            For Each f As String In Files
                Dim uuid As String = "", origen As String = "", msg As String = "", idg As String = ""
                Try
                    Dim x As XElement = XDocument.Load(f).Root
                    If x.Name.LocalName <> "Comprobante" Then Throw New Exception("El archivo no es un CFDI.")
                    Dim a = Function(e As XElement, k As String) e?.Attributes.FirstOrDefault(Function(t) t.Name.LocalName.Equals(k, StringComparison.OrdinalIgnoreCase))?.Value
                    Dim el = Function(k As String) x.Descendants.FirstOrDefault(Function(e) e.Name.LocalName = k)
                    uuid = If(a(el("TimbreFiscalDigital"), "UUID"), "").ToUpperInvariant
                    If uuid = "" Then Throw New Exception("El CFDI no está timbrado.")
                    Dim tipo As String = a(x, "TipoDeComprobante"), rfcE As String = a(el("Emisor"), "Rfc"), rfcR As String = a(el("Receptor"), "Rfc")
                    origen = If(tipo = "N" AndAlso rfcE = m_Settings.RFCCompany, "Recibos de Nómina", If(rfcE = m_Settings.RFCCompany, "Clientes", If(rfcR = m_Settings.RFCCompany, "Proveedores", "")))
                    If origen = "" Then Throw New Exception("Este comprobante no fue emitido por, ni para esta empresa.")
                    Dim found As DataRow = existing.Select($"{m_KeyField} = '{uuid}'").FirstOrDefault
                    If found IsNot Nothing Then
                        If Not m_Settings.Overwrite Then Throw New Exception("El comprobante ya existe.")
                        dtUUIDsExistentes.ImportRow(found)
                    End If
                    Dim d = Function(v As String) If(v Is Nothing, CObj(DBNull.Value), Date.Parse(v, Globalization.CultureInfo.InvariantCulture))
                    Dim n = Function(v As String) If(v Is Nothing, CObj(DBNull.Value), Double.Parse(v, Globalization.CultureInfo.InvariantCulture))
                    idg = CStr(gm.Rows.Count + 1)
                    gm.Rows.Add(CInt(idg), uuid, a(x, "Version"), a(x, "Serie"), a(x, "Folio"), d(a(x, "Fecha")), d(a(el("TimbreFiscalDigital"), "FechaTimbrado")), rfcE, a(el("Emisor"), "Nombre"),
                                rfcR, a(el("Receptor"), "Nombre"), tipo, a(x, "Moneda"), n(a(x, "SubTotal")), n(a(x, "Total")), origen, IdSucursal, File.ReadAllText(f))
                    res.Rows.Add(Path.GetFileName(f), uuid, "OK", "")
                Catch ex As Exception
                    msg = ex.Message
                    res.Rows.Add(Path.GetFileName(f), uuid, "Error", msg)
                End Try
                bit.Rows.Add(bit.Rows.Count + 1, idg, If(msg = "", "Importado", "Error"), Date.Now, Path.GetFileName(f), f, msg, origen)
                Counter += 1
            Next
            Return ds
        End Function
    End Class

End Namespace
