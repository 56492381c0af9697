' Reads and writes a foreign-trade complement kept in three books: a header book, a merchandise
' book and a specific-description book. The header book holds the issuer, owner, receiver and
' recipient data flattened into prefixed columns. Each book's physical table name is looked up at
' call time through CLS_MAESTRA from the book-name constants. Queries run through ExecuteDatatable
' and rows are inserted through Functions.InsertinBook. Reading cascades: GetEntityObject maps a
' header row and loads its merchandise with GetComplementoByOperationId2, whose mapper loads each
' item's descriptions with GetComplementoByOperationId3. Every lookup and statement uses the
' ConnectionString held by the instance.
Imports System.Text
Imports ProcLorvavex.LOG
Imports ProcLorvavex.DataAccess.Query
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Services.DataTransfer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.Complementos
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.ServiceLayer

Namespace DataLayer

''' <summary>
''' ExecuteDatatable is called on Me but is not declared here, so it comes from CLS_BaseDataObject;
''' every read in this class depends on it.
''' </summary>
Public Class CLS_gComercioExteriorDAO
    Inherits CLS_BaseDataObject

#Region "Definiciones"

    ''' <summary>
    ''' Book names are logical keys, not table names: CLS_MAESTRA.GetHeaderTableName turns them into
    ''' the physical table, and InsertinBook receives them directly.
    ''' </summary>
    Public Const m_BookName As String = "gComercioExterior"
    ''' <summary>
    ''' Merchandise rows store the owning header's NUM_DOC in their OperacionId column, which is how
    ''' GetEntityObject finds them.
    ''' </summary>
    Public Const m_BookName2 As String = "gComercioExteriorMercancia"
    ''' <summary>
    ''' Description rows store the owning merchandise row's NUM_DOC in their OperacionId column,
    ''' which is how GetEntityObject2 finds them.
    ''' </summary>
    Public Const m_BookName3 As String = "gMercanciaDescripcionEspecifica"

    '---- BOOK
    'COmercio exterior
    Public m_FieldName = New CLS_ComercioExteriorInfo.FieldNames()
    'Mercancia
    Public m_FieldName2 = New CLS_Mercancia.FieldNames()
    'Descripcion Especifica
    Public m_FieldName3 = New CLS_DescripcionEspecifica.FieldNames()
    'emisor
    Public m_FieldName4 = New CLS_Emisor.FieldNames()
    'prop
    Public m_FieldName5 = New CLS_Propietario.FieldNames()
    'receptor
    Public m_FieldName6 = New CLS_Receptor.FieldNames()
    'Destinatario
    Public m_FieldName7 = New CLS_Destinatario.FieldNames()
    'Domicilio
    Public m_FieldName8 = New CLS_DomicilioEmisor.FieldNames()

    'domicilio
    Public m_FieldName9 = New CLS_DomicilioReceptor.FieldNames()
    'domicilio destino
    Public m_FieldName10 = New CLS_DomicilioDestinatario.FieldNames()


    ''' <summary>
    ''' Stays Nothing unless the constructor finds a configured string or a caller assigns one; the
    ''' table-name helpers then return an empty string and the insert methods return 0.
    ''' </summary>
    Dim m_ConnectionString As String

    ''' <summary>
    ''' Takes the system-wide connection string as the default, so a caller only needs to set
    ''' ConnectionString to point at a different database.
    ''' </summary>
    Sub New()

        ' A blank or whitespace configured value is ignored, so an empty string never replaces
        ' Nothing here.
        If Not String.IsNullOrWhiteSpace(PROCNASA.GLOBAL.CONFIG.SystemConnectionString) Then
            Me.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString
        End If

    End Sub
    ''' <summary>
    ''' Every query, table-name lookup and insert in this class reads this value at call time, so
    ''' changing it affects all later calls.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return m_ConnectionString
        End Get
        Set(ByVal value As String)
            m_ConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Overridable so a derived DAO can return a different book key; VerifyFraccionArancelaria
    ''' resolves its table through BookName2, so the same applies there.
    ''' </summary>
    Public Overridable ReadOnly Property BookName() As String
        Get
            Return m_BookName
        End Get
    End Property

    ''' <summary>
    ''' No caching: each read makes a new CLS_MAESTRA lookup through GetHeaderTableName.
    ''' </summary>
    Private ReadOnly Property m_HeaderTableName() As String
        Get
            Return Me.GetHeaderTableName()
        End Get
    End Property


    ''' <summary>
    ''' The backing fields are declared without a type and so hold Object; this property gives
    ''' callers the typed FieldNames view, and Shadows hides any base member of the same name.
    ''' </summary>
    Public Overridable Shadows ReadOnly Property FieldName() As CLS_ComercioExteriorInfo.FieldNames
        Get
            Return m_FieldName
        End Get
    End Property

    ''' <summary>
    ''' Overridable accessor for the merchandise book key held in m_BookName2.
    ''' </summary>
    Public Overridable ReadOnly Property BookName2() As String
        Get
            Return m_BookName2
        End Get
    End Property

    ''' <summary>
    ''' Each read makes a new lookup through GetHeaderTableName2.
    ''' </summary>
    Private ReadOnly Property m_HeaderTableName2() As String
        Get
            Return Me.GetHeaderTableName2()
        End Get
    End Property
    ''' <summary>
    ''' Typed view of the merchandise column names; VerifyFraccionArancelaria takes the column it
    ''' alters from here.
    ''' </summary>
    Public Overridable Shadows ReadOnly Property FieldName2() As CLS_Mercancia.FieldNames
        Get
            Return m_FieldName2
        End Get
    End Property

    ''' <summary>
    ''' Overridable accessor for the description book key held in m_BookName3.
    ''' </summary>
    Public Overridable ReadOnly Property BookName3() As String
        Get
            Return m_BookName3
        End Get
    End Property

    ''' <summary>
    ''' Each read makes a new lookup through GetHeaderTableName3.
    ''' </summary>
    Private ReadOnly Property m_HeaderTableName3() As String
        Get
            Return Me.GetHeaderTableName3()
        End Get
    End Property
    ''' <summary>
    ''' Typed view of the description column names held in m_FieldName3.
    ''' </summary>
    Public Overridable Shadows ReadOnly Property FieldName3() As CLS_DescripcionEspecifica.FieldNames
        Get
            Return m_FieldName3
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the issuer column names; the issuer columns themselves are stored in the
    ''' header book.
    ''' </summary>
    Public Overridable Shadows ReadOnly Property FieldName4() As CLS_Emisor.FieldNames
        Get
            Return m_FieldName4
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the owner column names, stored in the header book with a Propietario prefix.
    ''' </summary>
    Public Overridable Shadows ReadOnly Property FieldName5() As CLS_Propietario.FieldNames
        Get
            Return m_FieldName5
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the receiver column names, stored in the header book with a Receptor prefix.
    ''' </summary>
    Public Overridable Shadows ReadOnly Property FieldName6() As CLS_Receptor.FieldNames
        Get
            Return m_FieldName6
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the recipient column names, stored in the header book with a Destinatario
    ''' prefix.
    ''' </summary>
    Public Overridable Shadows ReadOnly Property FieldName7() As CLS_Destinatario.FieldNames
        Get
            Return m_FieldName7
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the issuer address column names.
    ''' </summary>
    Public Overridable Shadows ReadOnly Property FieldName8() As CLS_DomicilioEmisor.FieldNames
        Get
            Return m_FieldName8
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the receiver address column names.
    ''' </summary>
    Public Overridable Shadows ReadOnly Property FieldName9() As CLS_DomicilioReceptor.FieldNames
        Get
            Return m_FieldName9
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the recipient address column names.
    ''' </summary>
    Public Overridable Shadows ReadOnly Property FieldName10() As CLS_DomicilioDestinatario.FieldNames
        Get
            Return m_FieldName10
        End Get
    End Property
#End Region


#Region "Complemento de Comercio Exterior"

    ''' <summary>
    ''' Returns an empty string, without touching the database, when the global configuration object
    ''' is Nothing or this instance has no connection string; the insert methods use that empty
    ''' result to skip the insert.
    ''' </summary>
    Public Function GetHeaderTableName() As String
        Dim TableName = String.Empty
        If PROCNASA.GLOBAL.CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty(ConnectionString) Then
            Dim DAO As New CLS_MAESTRA
            TableName = DAO.GetHeaderTableName(m_BookName)
        End If
        Return TableName
    End Function
    ''' <summary>
    ''' Same as GetHeaderTableName but for the merchandise book; Insert_Mercancia checks its result
    ''' before inserting.
    ''' </summary>
    Public Function GetHeaderTableName2() As String
        Dim TableName2 = String.Empty
        If PROCNASA.GLOBAL.CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty(ConnectionString) Then
            Dim DAO As New CLS_MAESTRA
            TableName2 = DAO.GetHeaderTableName(m_BookName2)
        End If
        Return TableName2
    End Function

    ''' <summary>
    ''' Same pattern for the description book; Insert_DescripcionEspecifica checks its result before
    ''' inserting.
    ''' </summary>
    Public Function GetHeaderTableName3() As String
        Dim TableName2 = String.Empty
        If PROCNASA.GLOBAL.CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty(ConnectionString) Then
            Dim DAO As New CLS_MAESTRA
            TableName2 = DAO.GetHeaderTableName(m_BookName3)
        End If
        Return TableName2
    End Function
    ''' <summary>
    ''' Finds the header linked to a generic operation id, returning only the first matching row as
    ''' an entity, or Nothing when no row matches.
    ''' </summary>
    Public Function GetComplementoByGenericId(ByVal GenericOperationId As Integer) As CLS_ComercioExteriorInfo
        Dim query As String
        Dim DT As DataTable = New DataTable()
        Dim TableName As String
        Dim CompEntity As CLS_ComercioExteriorInfo = Nothing
        Try
            Dim DAONew = New CLS_MAESTRA() With {
                    .ConnectionString = Me.ConnectionString
                    }

            ' A fresh CLS_MAESTRA receives this instance's connection string so the lookup runs
            ' against the same database as the query.
            TableName = DAONew.GetHeaderTableName(m_BookName)

            ' Both values are placed straight into the SQL text; the id is an Integer, so it needs
            ' no quoting. The num_doc > 0 filter keeps rows without a positive document number out
            ' of the result.
            query = String.Format("select * from {0} where (num_doc > 0) and (OperacionGenericId={1});", TableName, GenericOperationId)
            DT = Me.ExecuteDatatable(query, Nothing, Nothing)
            ' If several headers share the generic id, the rest are ignored; which one comes first
            ' depends on the database's row order, since the query has no ORDER BY.
            If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then
                CompEntity = Me.GetEntityObject(DT.Rows(0))
            End If
            Return CompEntity
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns every header tied to an operation and its book, each fully loaded with merchandise
    ''' and descriptions. An unknown book or no matching rows gives an empty list, never Nothing.
    ''' </summary>
    Public Function GetComplementoByOperationId(ByVal OperationBookId As Integer, ByVal OperationId As Integer) As List(Of CLS_ComercioExteriorInfo)
        Dim query As String
        Dim DT As DataTable = New DataTable()
        Dim TableName As String
        Dim CompList As List(Of CLS_ComercioExteriorInfo) = New List(Of CLS_ComercioExteriorInfo)
        Try
            Dim DAONew = New CLS_MAESTRA() With {
                        .ConnectionString = Me.ConnectionString
                        }

            TableName = DAONew.GetHeaderTableName(m_BookName)

            ' When the book does not resolve to a table, no query is sent and the empty list is
            ' returned.
            If Not String.IsNullOrEmpty(TableName) Then
                ' The arguments reach the format string as {1} = OperationId and {2} =
                ' OperationBookId, the reverse of the parameter order. For example (7, 120) gives
                ' OperacionId=120 and OperacionBookId=7.
                query = String.Format("select * from {0} where (num_doc > 0) and (OperacionId={1}) and (OperacionBookId={2});", TableName, OperationId, OperationBookId)
                DT = Me.ExecuteDatatable(query, Nothing, Nothing)
                If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then
                    ' Each GetEntityObject call runs one more query for merchandise plus one per
                    ' merchandise item, so three headers with two items each cost 3 + 6 extra
                    ' queries.
                    For Each row As DataRow In DT.Rows
                        CompList.Add(Me.GetEntityObject(row))

                    Next
                End If
            End If

            Return CompList
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Maps one header row into the entity graph. It builds the issuer, owner, receiver and
    ''' recipient objects and their addresses from prefixed columns, then loads the children. A
    ''' Nothing row yields Nothing.
    ''' </summary>
    Private Function GetEntityObject(row As DataRow) As CLS_ComercioExteriorInfo
        Dim Info As CLS_ComercioExteriorInfo = Nothing
        If row IsNot Nothing Then
            Info = New CLS_ComercioExteriorInfo
            ' NUM_DOC has no DBNull check; the header queries already require num_doc > 0.
            Info.Id = CInt(row("NUM_DOC"))
            ' IIf evaluates both branches, so ToString also runs on DBNull values; DBNull's
            ' ToString gives an empty string, so a null column becomes "" without an exception.
            Info.Version = CStr(IIf(Not IsDBNull(row("Version")), row("Version").ToString(), ""))
            Info.MotivoTraslado = CStr(IIf(Not IsDBNull(row("MotivoTraslado")), row("MotivoTraslado").ToString(), ""))
            Info.TipoOperacion = CStr(IIf(Not IsDBNull(row("TipoOperacion")), row("TipoOperacion").ToString(), ""))
            Info.ClaveDePedimento = CStr(IIf(Not IsDBNull(row("ClaveDePedimento")), row("ClaveDePedimento").ToString(), ""))
            ' Nullable integers are only assigned when the column has a value, so a DBNull leaves
            ' CertificadoOrigen without a value instead of 0.
            If Not (IsDBNull(row("CertificadoOrigen"))) Then Info.CertificadoOrigen = Convert.ToInt32(row("CertificadoOrigen"))
            Info.NumCertificadoOrigen = CStr(IIf(Not IsDBNull(row("NumCertificadoOrigen")), row("NumCertificadoOrigen").ToString(), ""))
            Info.NumeroExportadorConfiable = CStr(IIf(Not IsDBNull(row("NumeroExportadorConfiable")), row("NumeroExportadorConfiable").ToString(), ""))
            Info.Incoterm = CStr(IIf(Not IsDBNull(row("Incoterm")), row("Incoterm").ToString(), ""))
            If Not (IsDBNull(row("Subdivision"))) Then Info.Subdivision = Convert.ToInt32(row("Subdivision"))
            Info.Observaciones = CStr(IIf(Not IsDBNull(row("Observaciones")), row("Observaciones").ToString(), ""))
            ' Decimal columns fall back to 0 when DBNull, so a stored null and a stored zero look
            ' the same to the caller.
            Info.TipoCambioUSD = CDec(IIf(Not IsDBNull(row("TipoCambioUSD")), row("TipoCambioUSD"), 0))
            Info.TotalUSD = CDec(IIf(Not IsDBNull(row("TotalUSD")), row("TotalUSD"), 0))
            ' Nested objects are always created, even when every column in their group is DBNull,
            ' so callers can read Info.Emisor.Domicilio without null checks.
            Info.Emisor = New CLS_Emisor
            Info.Emisor.Curp = CStr(IIf(Not IsDBNull(row("EmisorCurp")), row("EmisorCurp").ToString(), ""))
            Info.Emisor.Domicilio = New CLS_DomicilioEmisor
            Info.Emisor.Domicilio.Calle = CStr(IIf(Not IsDBNull(row("EmisorCalle")), row("EmisorCalle").ToString(), ""))
            Info.Emisor.Domicilio.NumeroExterior = CStr(IIf(Not IsDBNull(row("EmisorNumeroExterior")), row("EmisorNumeroExterior").ToString(), ""))
            Info.Emisor.Domicilio.NumeroInterior = CStr(IIf(Not IsDBNull(row("EmisorNumeroInterior")), row("EmisorNumeroInterior").ToString(), ""))
            Info.Emisor.Domicilio.Colonia = CStr(IIf(Not IsDBNull(row("EmisorColonia")), row("EmisorColonia").ToString(), ""))
            Info.Emisor.Domicilio.Localidad = CStr(IIf(Not IsDBNull(row("EmisorLocalidad")), row("EmisorLocalidad").ToString(), ""))
            Info.Emisor.Domicilio.Referencia = CStr(IIf(Not IsDBNull(row("EmisorReferencia")), row("EmisorReferencia").ToString(), ""))
            Info.Emisor.Domicilio.Municipio = CStr(IIf(Not IsDBNull(row("EmisorMunicipio")), row("EmisorMunicipio").ToString(), ""))
            Info.Emisor.Domicilio.Estado = CStr(IIf(Not IsDBNull(row("EmisorEstado")), row("EmisorEstado").ToString(), ""))
            Info.Emisor.Domicilio.Pais = CStr(IIf(Not IsDBNull(row("EmisorPais")), row("EmisorPais").ToString(), ""))
            Info.Emisor.Domicilio.CodigoPostal = CStr(IIf(Not IsDBNull(row("EmisorCodigoPostal")), row("EmisorCodigoPostal").ToString(), ""))

            Info.Propietario = New CLS_Propietario
            ' These two owner columns are passed to CStr without ToString; CStr of a non-null
            ' column value still gives its string form.
            Info.Propietario.NumRegIdTrib = CStr(IIf(Not IsDBNull(row("PropietarioNumRegIdTrib")), row("PropietarioNumRegIdTrib"), ""))
            Info.Propietario.ResidenciaFiscal = CStr(IIf(Not IsDBNull(row("PropietarioResidenciaFiscal")), row("PropietarioResidenciaFiscal"), ""))


            Info.Receptor = New CLS_Receptor
            Info.Receptor.Curp = CStr(IIf(Not IsDBNull(row("ReceptorCurp")), row("ReceptorCurp").ToString(), ""))
            Info.Receptor.NumRegIdTrib = CStr(IIf(Not IsDBNull(row("ReceptorNumRegIdTrib")), row("ReceptorNumRegIdTrib").ToString(), ""))
            Info.Receptor.Domicilio = New CLS_DomicilioReceptor
            Info.Receptor.Domicilio.Calle = CStr(IIf(Not IsDBNull(row("ReceptorCalle")), row("ReceptorCalle").ToString(), ""))
            Info.Receptor.Domicilio.NumeroExterior = CStr(IIf(Not IsDBNull(row("ReceptorNumeroExterior")), row("ReceptorNumeroExterior").ToString(), ""))
            Info.Receptor.Domicilio.NumeroInterior = CStr(IIf(Not IsDBNull(row("ReceptorNumeroInterior")), row("ReceptorNumeroInterior").ToString(), ""))
            Info.Receptor.Domicilio.Colonia = CStr(IIf(Not IsDBNull(row("ReceptorColonia")), row("ReceptorColonia").ToString(), ""))
            Info.Receptor.Domicilio.Localidad = CStr(IIf(Not IsDBNull(row("ReceptorLocalidad")), row("ReceptorLocalidad").ToString(), ""))
            Info.Receptor.Domicilio.Referencia = CStr(IIf(Not IsDBNull(row("ReceptorReferencia")), row("ReceptorReferencia").ToString(), ""))
            Info.Receptor.Domicilio.Municipio = CStr(IIf(Not IsDBNull(row("ReceptorMunicipio")), row("ReceptorMunicipio").ToString(), ""))
            Info.Receptor.Domicilio.Estado = CStr(IIf(Not IsDBNull(row("ReceptorEstado")), row("ReceptorEstado").ToString(), ""))
            Info.Receptor.Domicilio.Pais = CStr(IIf(Not IsDBNull(row("ReceptorPais")), row("ReceptorPais").ToString(), ""))
            Info.Receptor.Domicilio.CodigoPostal = CStr(IIf(Not IsDBNull(row("ReceptorCodigoPostal")), row("ReceptorCodigoPostal").ToString(), ""))

            Info.Destinatario = New CLS_Destinatario
            Info.Destinatario.NumRegIdTrib = CStr(IIf(Not IsDBNull(row("DestinatarioNumRegIdTrib")), row("DestinatarioNumRegIdTrib").ToString(), ""))
            Info.Destinatario.Rfc = CStr(IIf(Not IsDBNull(row("DestinatarioRfc")), row("DestinatarioRfc").ToString(), ""))
            Info.Destinatario.Curp = CStr(IIf(Not IsDBNull(row("DestinatarioCurp")), row("DestinatarioCurp").ToString(), ""))
            Info.Destinatario.Nombre = CStr(IIf(Not IsDBNull(row("DestinatarioNombre")), row("DestinatarioNombre").ToString(), ""))
            Info.Destinatario.Domicilio = New CLS_DomicilioDestinatario
            Info.Destinatario.Domicilio.Calle = CStr(IIf(Not IsDBNull(row("DestinatarioCalle")), row("DestinatarioCalle").ToString(), ""))
            Info.Destinatario.Domicilio.NumeroExterior = CStr(IIf(Not IsDBNull(row("DestinatarioNumeroExterior")), row("DestinatarioNumeroExterior").ToString(), ""))
            Info.Destinatario.Domicilio.NumeroInterior = CStr(IIf(Not IsDBNull(row("DestinatarioNumeroInterior")), row("DestinatarioNumeroInterior").ToString(), ""))
            Info.Destinatario.Domicilio.Colonia = CStr(IIf(Not IsDBNull(row("DestinatarioColonia")), row("DestinatarioColonia").ToString(), ""))
            Info.Destinatario.Domicilio.Localidad = CStr(IIf(Not IsDBNull(row("DestinatarioLocalidad")), row("DestinatarioLocalidad").ToString(), ""))
            Info.Destinatario.Domicilio.Referencia = CStr(IIf(Not IsDBNull(row("DestinatarioReferencia")), row("DestinatarioReferencia").ToString(), ""))
            Info.Destinatario.Domicilio.Municipio = CStr(IIf(Not IsDBNull(row("DestinatarioMunicipio")), row("DestinatarioMunicipio").ToString(), ""))
            Info.Destinatario.Domicilio.Estado = CStr(IIf(Not IsDBNull(row("DestinatarioEstado")), row("DestinatarioEstado").ToString(), ""))
            Info.Destinatario.Domicilio.Pais = CStr(IIf(Not IsDBNull(row("DestinatarioPais")), row("DestinatarioPais").ToString(), ""))
            Info.Destinatario.Domicilio.CodigoPostal = CStr(IIf(Not IsDBNull(row("DestinatarioCodigoPostal")), row("DestinatarioCodigoPostal").ToString(), ""))


            'MERCANCIAS
            Info.Mercancias = New List(Of CLS_Mercancia)
            ' "0" tells GetComplementoByOperationId2 not to filter by NoIdentificacion, and
            ' Info.Id (the header's NUM_DOC) is the merchandise OperacionId. Example: header
            ' NUM_DOC 15 loads merchandise rows with OperacionId=15, say NUM_DOC 40 and 41, whose
            ' descriptions are rows with OperacionId 40 and 41.
            Info.Mercancias = Me.GetComplementoByOperationId2("0", Info.Id)


            ' Read after the children are loaded; these link the header to its operation, unlike
            ' the child OperacionId columns, which point to a parent NUM_DOC.
            Info.OperacionId = CInt(IIf(Not IsDBNull(row("OperacionId")), row("OperacionId"), 0))
            Info.OperacionBookId = CInt(IIf(Not IsDBNull(row("OperacionBookId")), row("OperacionBookId"), 0))
            Info.OperacionGenericId = CInt(IIf(Not IsDBNull(row("OperacionGenericId")), row("OperacionGenericId"), 0))
        End If
        Return Info
    End Function


    ''' <summary>
    ''' Writes one header row into the header book and returns InsertinBook's Integer result. It
    ''' returns 0 (the Integer default) when the argument is Nothing or the book has no resolvable
    ''' table.
    ''' </summary>
    Public Function Insert_ComercioExterior(ByVal ComercioExterior As CLS_ComercioExteriorInfo) As Integer
        Try
            If ComercioExterior IsNot Nothing Then
                Dim Info As CLS_ComercioExteriorInfo = ComercioExterior

                Dim FieldValues As New List(Of CLS_FieldValues)()
                FieldValues.Add(New CLS_FieldValues("Version", Info.Version))
                FieldValues.Add(New CLS_FieldValues("TipoOperacion", Info.TipoOperacion))
                FieldValues.Add(New CLS_FieldValues("ClaveDePedimento", Info.ClaveDePedimento))
                FieldValues.Add(New CLS_FieldValues("NumCertificadoOrigen", Info.NumCertificadoOrigen))
                FieldValues.Add(New CLS_FieldValues("NumeroExportadorConfiable", Info.NumeroExportadorConfiable))
                FieldValues.Add(New CLS_FieldValues("Incoterm", Info.Incoterm))
                FieldValues.Add(New CLS_FieldValues("MotivoTraslado", Info.MotivoTraslado))
                ' .Value throws InvalidOperationException when CertificadoOrigen or Subdivision
                ' has no value, so callers must set both before inserting.
                FieldValues.Add(New CLS_FieldValues("CertificadoOrigen", CStr(Info.CertificadoOrigen.Value), FieldType.Int))
                FieldValues.Add(New CLS_FieldValues("Subdivision", CStr(Info.Subdivision.Value), FieldType.Int))
                ' Decimals are turned into text with CStr, which uses the current culture's number
                ' format.
                FieldValues.Add(New CLS_FieldValues("TipoCambioUSD", CStr(Info.TipoCambioUSD), FieldType.Int))
                FieldValues.Add(New CLS_FieldValues("TotalUSD", CStr(Info.TotalUSD), FieldType.Int))
                FieldValues.Add(New CLS_FieldValues("Observaciones", Info.Observaciones))

                ' Propietario, Emisor, Receptor, Destinatario and their Domicilio objects are
                ' dereferenced without checks, so each must be non-null or a
                ' NullReferenceException escapes.
                FieldValues.Add(New CLS_FieldValues("PropietarioNumRegIdTrib", Info.Propietario.NumRegIdTrib))
                FieldValues.Add(New CLS_FieldValues("PropietarioResidenciaFiscal", Info.Propietario.ResidenciaFiscal))

                FieldValues.Add(New CLS_FieldValues("EmisorCurp", Info.Emisor.Curp))
                FieldValues.Add(New CLS_FieldValues("EmisorCalle", Info.Emisor.Domicilio.Calle))
                FieldValues.Add(New CLS_FieldValues("EmisorNumeroExterior", Info.Emisor.Domicilio.NumeroExterior))
                FieldValues.Add(New CLS_FieldValues("EmisorNumeroInterior", Info.Emisor.Domicilio.NumeroInterior))
                FieldValues.Add(New CLS_FieldValues("EmisorColonia", Info.Emisor.Domicilio.Colonia))
                FieldValues.Add(New CLS_FieldValues("EmisorLocalidad", Info.Emisor.Domicilio.Localidad))
                FieldValues.Add(New CLS_FieldValues("EmisorReferencia", Info.Emisor.Domicilio.Referencia))
                FieldValues.Add(New CLS_FieldValues("EmisorMunicipio", Info.Emisor.Domicilio.Municipio))
                FieldValues.Add(New CLS_FieldValues("EmisorEstado", Info.Emisor.Domicilio.Estado))
                FieldValues.Add(New CLS_FieldValues("EmisorPais", Info.Emisor.Domicilio.Pais))
                FieldValues.Add(New CLS_FieldValues("EmisorCodigoPostal", Info.Emisor.Domicilio.CodigoPostal))

                FieldValues.Add(New CLS_FieldValues("ReceptorCurp", Info.Receptor.Curp))
                FieldValues.Add(New CLS_FieldValues("ReceptorNumRegIdTrib", Info.Receptor.NumRegIdTrib))
                FieldValues.Add(New CLS_FieldValues("ReceptorCalle", Info.Receptor.Domicilio.Calle))
                FieldValues.Add(New CLS_FieldValues("ReceptorNumeroExterior", Info.Receptor.Domicilio.NumeroExterior))
                FieldValues.Add(New CLS_FieldValues("ReceptorNumeroInterior", Info.Receptor.Domicilio.NumeroInterior))
                FieldValues.Add(New CLS_FieldValues("ReceptorColonia", Info.Receptor.Domicilio.Colonia))
                FieldValues.Add(New CLS_FieldValues("ReceptorLocalidad", Info.Receptor.Domicilio.Localidad))
                FieldValues.Add(New CLS_FieldValues("ReceptorReferencia", Info.Receptor.Domicilio.Referencia))
                FieldValues.Add(New CLS_FieldValues("ReceptorMunicipio", Info.Receptor.Domicilio.Municipio))
                FieldValues.Add(New CLS_FieldValues("ReceptorEstado", Info.Receptor.Domicilio.Estado))
                FieldValues.Add(New CLS_FieldValues("ReceptorPais", Info.Receptor.Domicilio.Pais))
                FieldValues.Add(New CLS_FieldValues("ReceptorCodigoPostal", Info.Receptor.Domicilio.CodigoPostal))

                FieldValues.Add(New CLS_FieldValues("DestinatarioCurp", Info.Destinatario.Curp))
                FieldValues.Add(New CLS_FieldValues("DestinatarioNumRegIdTrib", Info.Destinatario.NumRegIdTrib))
                FieldValues.Add(New CLS_FieldValues("DestinatarioRfc", Info.Destinatario.Rfc))
                FieldValues.Add(New CLS_FieldValues("DestinatarioNombre", Info.Destinatario.Nombre))
                FieldValues.Add(New CLS_FieldValues("DestinatarioCalle", Info.Destinatario.Domicilio.Calle))
                FieldValues.Add(New CLS_FieldValues("DestinatarioNumeroExterior", Info.Destinatario.Domicilio.NumeroExterior))
                FieldValues.Add(New CLS_FieldValues("DestinatarioNumeroInterior", Info.Destinatario.Domicilio.NumeroInterior))
                FieldValues.Add(New CLS_FieldValues("DestinatarioColonia", Info.Destinatario.Domicilio.Colonia))
                FieldValues.Add(New CLS_FieldValues("DestinatarioLocalidad", Info.Destinatario.Domicilio.Localidad))
                FieldValues.Add(New CLS_FieldValues("DestinatarioReferencia", Info.Destinatario.Domicilio.Referencia))
                FieldValues.Add(New CLS_FieldValues("DestinatarioMunicipio", Info.Destinatario.Domicilio.Municipio))
                FieldValues.Add(New CLS_FieldValues("DestinatarioEstado", Info.Destinatario.Domicilio.Estado))
                FieldValues.Add(New CLS_FieldValues("DestinatarioPais", Info.Destinatario.Domicilio.Pais))
                FieldValues.Add(New CLS_FieldValues("DestinatarioCodigoPostal", Info.Destinatario.Domicilio.CodigoPostal))

                ' Of the three link columns the reader maps, only OperacionId is written here;
                ' OperacionBookId and OperacionGenericId are not part of the field list.
                FieldValues.Add(New CLS_FieldValues("OperacionId", CStr(Info.OperacionId), FieldType.Int))

                ' The table lookup runs only as a guard: when it is empty, control skips the
                ' Return and the function ends with 0.
                If Not String.IsNullOrWhiteSpace(Me.GetHeaderTableName()) Then
                    ' InsertinBook receives the book key and this instance's connection string,
                    ' not the resolved table name.
                    Return Functions.InsertinBook(m_BookName, FieldValues, Nothing, Me.ConnectionString)
                End If
                Info = Nothing
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Inserts one merchandise row. It returns InsertinBook's result, or 0 when the argument is
    ''' Nothing or the merchandise book has no table. DescripcionesEspecificas are not written here;
    ''' each needs its own Insert_DescripcionEspecifica call.
    ''' </summary>
    Public Function Insert_Mercancia(ByVal Mercancia As CLS_Mercancia) As Integer
        Try
            If Mercancia IsNot Nothing Then
                Dim Info As CLS_Mercancia = Mercancia

                Dim FieldValues As New List(Of CLS_FieldValues)()
                FieldValues.Add(New CLS_FieldValues("NoIdentificacion", Info.NoIdentificacion))
                FieldValues.Add(New CLS_FieldValues("FraccionArancelaria", Info.FraccionArancelaria))
                FieldValues.Add(New CLS_FieldValues("UnidadAduana", Info.UnidadAduana))
                FieldValues.Add(New CLS_FieldValues("CantidadAduana", CStr(Info.CantidadAduana), FieldType.Int))
                FieldValues.Add(New CLS_FieldValues("ValorUnitarioAduana", CStr(Info.ValorUnitarioAduana), FieldType.Int))
                FieldValues.Add(New CLS_FieldValues("ValorDolares", CStr(Info.ValorDolares), FieldType.Int))

                ' For GetEntityObject to find this row later, OperacionId must hold the NUM_DOC of
                ' the header it belongs to.
                FieldValues.Add(New CLS_FieldValues("OperacionId", CStr(Info.OperacionId), FieldType.Int))

                If Not String.IsNullOrWhiteSpace(Me.GetHeaderTableName2()) Then
                    Return Functions.InsertinBook(m_BookName2, FieldValues, Nothing, Me.ConnectionString)

                End If
                Info = Nothing
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Inserts one description row. It returns InsertinBook's result, or 0 when the argument is
    ''' Nothing or the description book has no table.
    ''' </summary>
    Public Function Insert_DescripcionEspecifica(ByVal DescripcionEspecifica As CLS_DescripcionEspecifica) As Integer
        Try
            If DescripcionEspecifica IsNot Nothing Then
                Dim Info As CLS_DescripcionEspecifica = DescripcionEspecifica

                Dim FieldValues As New List(Of CLS_FieldValues)()
                FieldValues.Add(New CLS_FieldValues("Marca", Info.Marca))
                FieldValues.Add(New CLS_FieldValues("Modelo", Info.Modelo))
                FieldValues.Add(New CLS_FieldValues("SubModelo", Info.SubModelo))
                FieldValues.Add(New CLS_FieldValues("NumeroSerie", Info.NumeroSerie))

                ' OperacionId must hold the NUM_DOC of the owning merchandise row, since
                ' GetEntityObject2 looks descriptions up by that value.
                FieldValues.Add(New CLS_FieldValues("OperacionId", CStr(Info.OperacionId), FieldType.Int))

                If Not String.IsNullOrWhiteSpace(Me.GetHeaderTableName3()) Then
                    Return Functions.InsertinBook(m_BookName3, FieldValues, Nothing, Me.ConnectionString)

                End If
                Info = Nothing
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Widens the FraccionArancelaria column of the merchandise table from 8 to 10 characters.
    ''' After one successful run the length is no longer 8, so the IF fails and later runs change
    ''' nothing.
    ''' </summary>
    Public Sub VerifyFraccionArancelaria()
        Try

            Dim DAOMaestra As New CLS_MAESTRA()
            ' Resolved through the overridable BookName2 rather than the constant, so a derived
            ' DAO redirects this schema change as well.
            Dim TableName As String = DAOMaestra.GetHeaderTableName(Me.BookName2.ToString())
            Dim Script As New StringBuilder()
            Dim ColumnName As String = FieldName2.FraccionArancelaria

            ' The condition matches only when the column exists with a maximum length of exactly
            ' 8; any other length, or a missing table or column, leaves the schema untouched.
            Script.AppendLine(String.Format("IF EXISTS(SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = '{0}' AND COLUMN_NAME = '{1}' AND CHARACTER_MAXIMUM_LENGTH = 8)", TableName, ColumnName))
            Script.AppendLine("BEGIN")
            ' Table and column names are placed directly into the script because identifiers
            ' cannot be passed as SQL parameters.
            Script.AppendLine(String.Format("    ALTER TABLE {0} ALTER COLUMN {1} NVARCHAR(10)", TableName, ColumnName))
            Script.AppendLine("END")

            ' The full script goes to the trace listeners before it runs, so the attempted
            ' statement can be seen even if execution fails.
            Trace.WriteLine(Script.ToString())

            ' The script runs as a single batch with this instance's connection string; 9999 is
            ' passed through to SqlHelper.ExecuteNonQuery unchanged.
            PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(Script.ToString(), Me.ConnectionString, 9999)


        Catch ex As Exception
            Throw

        End Try
    End Sub
#End Region

#Region "Mercancia"

    ''' <summary>
    ''' Loads merchandise rows for a parent NUM_DOC, optionally narrowed to one NoIdentificacion.
    ''' Each row is mapped by GetEntityObject2, which also loads its descriptions. Returns an empty
    ''' list when the book has no table or nothing matches.
    ''' </summary>
    Public Function GetComplementoByOperationId2(ByVal NoIdent As String, ByVal OperationId As Integer) As List(Of CLS_Mercancia)
        Dim query As String
        Dim DT As DataTable = New DataTable()
        Dim TableName As String
        Dim CompList As List(Of CLS_Mercancia) = New List(Of CLS_Mercancia)
        Try
            Dim DAONew = New CLS_MAESTRA() With {
                        .ConnectionString = Me.ConnectionString
                        }

            TableName = DAONew.GetHeaderTableName(m_BookName2)

            If Not String.IsNullOrEmpty(TableName) Then
                ' "0" is the sentinel for no identifier filter, so a real NoIdentificacion equal
                ' to "0" cannot be searched on its own; it returns every item of the operation.
                If NoIdent <> "0" Then
                    ' Single quotes are doubled before the value goes into the SQL literal. For
                    ' example AB'1 becomes 'AB''1', which SQL Server reads back as AB'1.
                    query = String.Format("select * from {0} where (OperacionId={1} AND NoIdentificacion='{2}');", TableName, OperationId, Replace(NoIdent, "'", "''"))
                Else
                    query = String.Format("select * from {0} where (OperacionId={1});", TableName, OperationId)
                End If

                ' Unlike the header queries, there is no num_doc > 0 filter here, so every row
                ' with the matching OperacionId is returned.
                DT = Me.ExecuteDatatable(query, Nothing, Nothing)
                If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then
                    For Each row As DataRow In DT.Rows
                        CompList.Add(Me.GetEntityObject2(row))
                    Next
                End If
            End If

            Return CompList
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Maps one merchandise row; DBNull text columns become "" and DBNull decimal columns become 0.
    ''' </summary>
    Private Function GetEntityObject2(row As DataRow) As CLS_Mercancia
        Dim Info As CLS_Mercancia = Nothing
        If row IsNot Nothing Then
            Info = New CLS_Mercancia
            ' NUM_DOC is read without a DBNull check and, besides becoming Id, is the key used
            ' below to find this item's descriptions.
            Info.Id = CInt(row("NUM_DOC"))
            Info.NoIdentificacion = CStr(IIf(Not IsDBNull(row("NoIdentificacion")), row("NoIdentificacion"), ""))
            Info.FraccionArancelaria = CStr(IIf(Not IsDBNull(row("FraccionArancelaria")), row("FraccionArancelaria"), ""))
            Info.CantidadAduana = CDec(IIf(Not IsDBNull(row("CantidadAduana")), row("CantidadAduana"), 0))
            Info.UnidadAduana = CStr(IIf(Not IsDBNull(row("UnidadAduana")), row("UnidadAduana"), ""))
            Info.ValorUnitarioAduana = CDec(IIf(Not IsDBNull(row("ValorUnitarioAduana")), row("ValorUnitarioAduana"), 0))
            Info.ValorDolares = CDec(IIf(Not IsDBNull(row("ValorDolares")), row("ValorDolares"), 0))

            'DESCRIPCION ESPECIFICA
            Info.DescripcionesEspecificas = New List(Of CLS_DescripcionEspecifica)
            ' The first argument is passed to GetComplementoByOperationId3 as OperationBookId, but
            ' that method's query does not use it. Descriptions are matched only by OperacionId
            ' equal to this row's NUM_DOC.
            Info.DescripcionesEspecificas = Me.GetComplementoByOperationId3(0, CInt(row("NUM_DOC")))

        End If
        Return Info
    End Function

#End Region

#Region "Descripcion_especifica"
    ''' <summary>
    ''' Loads description rows for a merchandise NUM_DOC and returns an empty list when the book has
    ''' no table or nothing matches.
    ''' </summary>
    Public Function GetComplementoByOperationId3(ByVal OperationBookId As Integer, ByVal OperationId As Integer) As List(Of CLS_DescripcionEspecifica)
        Dim query As String
        Dim DT As DataTable = New DataTable()
        Dim TableName As String
        Dim CompList As List(Of CLS_DescripcionEspecifica) = New List(Of CLS_DescripcionEspecifica)
        Try
            Dim DAONew = New CLS_MAESTRA() With {
                        .ConnectionString = Me.ConnectionString
                        }

            TableName = DAONew.GetHeaderTableName(m_BookName3)

            If Not String.IsNullOrEmpty(TableName) Then
                ' The format string has only {0} and {1}, so OperationBookId is passed but never
                ' appears in the query; filtering is by OperacionId alone.
                query = String.Format("select * from {0} where (OperacionId={1});", TableName, OperationId, OperationBookId)
                DT = Me.ExecuteDatatable(query, Nothing, Nothing)
                If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then
                    For Each row As DataRow In DT.Rows
                        CompList.Add(Me.GetEntityObject3(row))

                    Next
                End If
            End If

            Return CompList
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Maps a description row into its four text fields; no id or link column is copied onto the
    ''' entity.
    ''' </summary>
    Private Function GetEntityObject3(row As DataRow) As CLS_DescripcionEspecifica
        Dim Info As CLS_DescripcionEspecifica = Nothing
        If row IsNot Nothing Then
            Info = New CLS_DescripcionEspecifica
            ' DBNull text becomes "" here as well, so a missing brand cannot be told apart from an
            ' empty one.
            Info.Marca = CStr(IIf(Not IsDBNull(row("Marca")), row("Marca"), ""))
            Info.Modelo = CStr(IIf(Not IsDBNull(row("Modelo")), row("Modelo"), ""))
            Info.SubModelo = CStr(IIf(Not IsDBNull(row("SubModelo")), row("SubModelo"), ""))
            Info.NumeroSerie = CStr(IIf(Not IsDBNull(row("NumeroSerie")), row("NumeroSerie"), ""))
        End If
        Return Info
    End Function

#End Region
End Class

End Namespace
