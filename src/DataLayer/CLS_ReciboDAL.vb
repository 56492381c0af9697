' Reads and maintains payroll receipt records in SQL Server tables whose physical names are
' resolved at run time, through CLS_MAESTRA or Functions, from book names such as gRecibos,
' gMaestra, gMaestraSAT and eEmployee. FindBy builds a filter from the fields of a CLS_ReciboInfo
' that differ from a new instance, then turns each result row into an entity through
' GetEntityObject. The other members compose SQL text directly and either return a DataTable or
' run updates and index creation. A row counts as live only while NUM_DOC is positive: the lookups
' and updates filter on NUM_DOC > 0, and ChkIfIsInDB retires rows by negating it. String arguments
' are placed in the SQL only after their single quotes are doubled.
Imports System.Text
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.Utils
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

Namespace DataLayer
    ''' <summary>
    ''' Queries run on ConnectionString, which is read at call time, so setting it after
    ''' construction affects later calls. ActualizarComprobanteIdXUUID runs on the global system
    ''' connection string instead. Several methods create CLS_MAESTRA without passing this
    ''' instance's ConnectionString to it.
    ''' </summary>
    Public Class CLS_ReciboDAL

        ''' <summary>
        ''' Base book name returned by BookName. ChkIfIsInDB appends "SAT" to it, giving
        ''' gRecibosSAT.
        ''' </summary>
        Public Const m_BookName As String = "gRecibos"

#Region "Internal Variables"

        ''' <summary>
        ''' Scratch holder for a resolved table name. Every method that reads it assigns it first,
        ''' so nothing carries over between calls. The GetRecibosNominas* and GetXMLgMaestra*
        ''' methods declare a local of the same name, which hides this field.
        ''' </summary>
        Private HeaderTableName As String = String.Empty

        ''' <summary>
        ''' Supplies the column names used both in FindBy's WHERE clause and as DataRow indexers in
        ''' GetEntityObject, so a name here must match a column in the receipts table.
        ''' </summary>
        Private m_fieldName As New EntityObjects.CLS_ReciboInfo.FieldNames

        Private m_ConnectionString As String

#End Region

#Region "Public Constructor"

        ''' <summary>
        ''' Copies the global system connection string only when it is non-empty. Otherwise
        ''' ConnectionString stays Nothing until a caller assigns it.
        ''' </summary>
        Public Sub New()
            If Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
            End If
        End Sub

#End Region

#Region "Public Properties"

        ''' <summary>
        ''' Overridable, so a derived class can redirect every gRecibos lookup in this class to
        ''' another book, including the "SAT" suffixed form used by ChkIfIsInDB.
        ''' </summary>
        Public Overridable ReadOnly Property BookName As String
            Get
                Return m_BookName
            End Get
        End Property

        Public Property ConnectionString As String
            Get
                Return m_ConnectionString
            End Get
            Set(value As String)
                m_ConnectionString = value
            End Set
        End Property

        Public Overridable ReadOnly Property FieldName As EntityObjects.CLS_ReciboInfo.FieldNames
            Get
                Return m_fieldName
            End Get
        End Property

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Buscar información.
        ''' </summary>
        ''' <param name="ReciboInfo"></param>
        ''' <returns></returns>
        Public Overridable Function FindBy(ByVal ReciboInfo As EntityObjects.CLS_ReciboInfo) As List(Of EntityObjects.CLS_ReciboInfo)

            ' A Nothing argument skips the query and yields Nothing. That is also the result when
            ' no rows match, so a caller never receives an empty list.
            If ReciboInfo IsNot Nothing Then

                ' Resolves the table for BookName on this instance's connection and stores it in
                ' the shared field for the FROM clause below.
                HeaderTableName = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)
                ' The base condition keeps only live rows, and it lets every optional criterion
                ' below be appended with a leading " and ".
                Dim cmdWHERE As String = " where num_doc > 0 "

                ' A fresh entity is the reference for "not set". A criterion is added only when
                ' the caller's value differs from what a new CLS_ReciboInfo holds, so a property
                ' left untouched adds no filter. A property deliberately set to that default value
                ' cannot be searched for either.
                Dim orgCompReceptorInfo As New EntityObjects.CLS_ReciboInfo
                ' Id-type criteria are formatted unquoted, so they are compared as numbers.
                If orgCompReceptorInfo.ComprobanteBookId <> ReciboInfo.ComprobanteBookId Then cmdWHERE += String.Format(" and {0} = {1}", FieldName.ComprobanteBookId, ReciboInfo.ComprobanteBookId)

                If orgCompReceptorInfo.ComprobanteId <> ReciboInfo.ComprobanteId Then cmdWHERE += String.Format(" and {0} = {1}", FieldName.ComprobanteId, ReciboInfo.ComprobanteId)

                If orgCompReceptorInfo.Id <> ReciboInfo.Id Then cmdWHERE += String.Format(" and {0} = {1}", FieldName.Id, ReciboInfo.Id)

                ' Folio is the only text criterion, so it is quoted and any embedded quote is
                ' doubled. For example, A'1 becomes = 'A''1'.
                If orgCompReceptorInfo.Folio <> ReciboInfo.Folio Then cmdWHERE += String.Format(" and {0} = '{1}'", FieldName.Folio, Replace(ReciboInfo.Folio, "'", "''"))

                ' With only Id set to 7, the text sent is "select * from <table>  where num_doc >
                ' 0  and <Id column> = 7".
                Dim tbl As DataTable = SqlHelper.ExecuteDatatable(String.Format("select * from {0} {1}", HeaderTableName, cmdWHERE), ConnectionString)

                If tbl IsNot Nothing AndAlso tbl.Rows.Count > 0 Then
                    Dim result As New List(Of EntityObjects.CLS_ReciboInfo)
                    ' Rows are mapped in table order. GetEntityObject throws if any column named
                    ' in FieldName is absent from the result set.
                    For Each row As DataRow In tbl.Rows
                        result.Add(GetEntityObject(row))
                    Next
                    Return result
                End If

            End If

            Return Nothing

        End Function

#End Region

#Region "Private Methods"

        ''' <summary>
        ''' Parsea la informacion en el objeto.
        ''' </summary>
        ''' <param name="Row">Datarow que contiene la info.</param>
        ''' <returns></returns>
        Private Function GetEntityObject(ByVal Row As DataRow) As EntityObjects.CLS_ReciboInfo

            ' A missing row is reported by throwing rather than by returning Nothing, so FindBy
            ' never adds a Nothing entry to its list.
            If Row IsNot Nothing Then

                Dim ReciboInfo As New EntityObjects.CLS_ReciboInfo

                ' Two patterns run through this block. Numeric, date and flag columns are copied
                ' only when not DBNull, which leaves the property at the value a new
                ' CLS_ReciboInfo holds. Text columns always go through ToString.Trim, so DBNull
                ' becomes an empty string and padding is removed. Assignments from the Object
                ' indexer rely on implicit conversion to each property's type.
                With ReciboInfo
                    If Not IsDBNull(Row(FieldName.AccionPrecioAlOtorgarse)) Then
                        .AccionPrecioAlOtorgarse = Row(FieldName.AccionPrecioAlOtorgarse)
                    End If
                    If Not IsDBNull(Row(FieldName.AccionValorMercado)) Then
                        .AccionValorMercado = Row(FieldName.AccionValorMercado)
                    End If
                    If Not IsDBNull(Row(FieldName.Antiguedad)) Then
                        .Antiguedad = Row(FieldName.Antiguedad)
                    End If
                    ' An example of the text pattern: a stored value of "  ABC  " arrives as
                    ' "ABC", and a NULL arrives as "".
                    .Banco = Row(FieldName.Banco).ToString.Trim
                    .Calle = Row(FieldName.Calle).ToString.Trim
                    .CLABE = Row(FieldName.CLABE).ToString.Trim
                    .Clave = Row(FieldName.Clave).ToString.Trim
                    .ClaveEntFed = Row(FieldName.ClaveEntFed).ToString.Trim
                    .ClaveNomina = Row(FieldName.ClaveNomina).ToString.Trim
                    .CodigoPostal = Row(FieldName.CodigoPostal).ToString.Trim
                    .Colonia = Row(FieldName.Colonia).ToString.Trim
                    If Not IsDBNull(Row(FieldName.CompensacionAnio)) Then
                        .CompensacionAnio = Row(FieldName.CompensacionAnio)
                    End If
                    If Not IsDBNull(Row(FieldName.CompensacionRemanenteSalFav)) Then
                        .CompensacionRemanenteSalFav = Row(FieldName.CompensacionRemanenteSalFav)
                    End If
                    If Not IsDBNull(Row(FieldName.CompensacionSaldoAFavor)) Then
                        .CompensacionSaldoAFavor = Row(FieldName.CompensacionSaldoAFavor)
                    End If
                    ' ComprobanteBookId and ComprobanteId link this receipt to a row in another
                    ' book; ActualizarComprobanteIdXUUID writes both of them.
                    If Not IsDBNull(Row(FieldName.ComprobanteBookId)) Then
                        .ComprobanteBookId = Row(FieldName.ComprobanteBookId)
                    End If
                    If Not IsDBNull(Row(FieldName.ComprobanteId)) Then
                        .ComprobanteId = Row(FieldName.ComprobanteId)
                    End If
                    .Concepto = Row(FieldName.Concepto).ToString.Trim
                    .ConceptoPago = Row(FieldName.ConceptoPago).ToString.Trim
                    .CondicionesDePago = Row(FieldName.CondicionesDePago).ToString.Trim
                    .CuentaBancaria = Row(FieldName.CuentaBancaria).ToString.Trim
                    .CURP = Row(FieldName.CURP).ToString.Trim
                    If Not IsDBNull(Row(FieldName.DeduccionImporte)) Then
                        .DeduccionImporte = Row(FieldName.DeduccionImporte)
                    End If
                    .Departamento = Row(FieldName.Departamento).ToString.Trim
                    If Not IsDBNull(Row(FieldName.DescuentoIncapacidad)) Then
                        .DescuentoIncapacidad = Row(FieldName.DescuentoIncapacidad)
                    End If
                    If Not IsDBNull(Row(FieldName.DiasHorasExtra)) Then
                        .DiasHorasExtra = Row(FieldName.DiasHorasExtra)
                    End If
                    If Not IsDBNull(Row(FieldName.DiasIncapacidad)) Then
                        .DiasIncapacidad = Row(FieldName.DiasIncapacidad)
                    End If
                    .Email = Row(FieldName.Email).ToString.Trim
                    .EmisorCurp = Row(FieldName.EmisorCurp).ToString.Trim
                    .ErrorMessage = Row(FieldName.ErrorMessage).ToString.Trim
                    .Estado = Row(FieldName.Estado).ToString.Trim
                    If Not IsDBNull(Row(FieldName.FechaFinalPago)) Then
                        .FechaFinalPago = Row(FieldName.FechaFinalPago)
                    End If
                    If Not IsDBNull(Row(FieldName.FechaInicialPago)) Then
                        .FechaInicialPago = Row(FieldName.FechaInicialPago)
                    End If
                    If Not IsDBNull(Row(FieldName.FechaInicioRelLaboral)) Then
                        .FechaInicioRelLaboral = Row(FieldName.FechaInicioRelLaboral)
                    End If
                    If Not IsDBNull(Row(FieldName.FechaPago)) Then
                        .FechaPago = Row(FieldName.FechaPago)
                    End If
                    .Folio = Row(FieldName.Folio).ToString.Trim
                    .FormaPago = Row(FieldName.FormaPago).ToString.Trim
                    If Not IsDBNull(Row(FieldName.HorasExtra)) Then
                        .HorasExtra = Row(FieldName.HorasExtra)
                    End If
                    ' Id is copied like the other nullable columns, so a DBNull Id leaves the
                    ' entity's default in place, and FindBy would then treat it as unset if the
                    ' entity were reused as criteria.
                    If Not IsDBNull(Row(FieldName.Id)) Then
                        .Id = Row(FieldName.Id)
                    End If
                    If Not IsDBNull(Row(FieldName.IdBitacora)) Then
                        .IdBitacora = Row(FieldName.IdBitacora)
                    End If
                    ' A blank or DBNull value maps to 0, because DBNull.ToString gives an empty
                    ' string. Any other value is trimmed through a late-bound Trim call and
                    ' converted on assignment, so " 17 " reaches the property as "17".
                    If Row(FieldName.IdOperation).ToString.Trim = String.Empty Then
                        .IdOperation = 0
                    Else
                        .IdOperation = Row(FieldName.IdOperation).trim
                    End If
                    If Not IsDBNull(Row(FieldName.ImporteExento)) Then
                        .ImporteExento = Row(FieldName.ImporteExento)
                    End If
                    If Not IsDBNull(Row(FieldName.ImporteGravado)) Then
                        .ImporteGravado = Row(FieldName.ImporteGravado)
                    End If
                    If Not IsDBNull(Row(FieldName.ImporteMonetario)) Then
                        .ImporteMonetario = Row(FieldName.ImporteMonetario)
                    End If
                    If Not IsDBNull(Row(FieldName.ImportePagadoHorasExtra)) Then
                        .ImportePagadoHorasExtra = Row(FieldName.ImportePagadoHorasExtra)
                    End If
                    ' IsCanceled and IsInGuardata are read only when present. A NULL leaves the
                    ' entity's default flag value in place rather than forcing False.
                    If Not IsDBNull(Row(FieldName.IsCanceled)) Then
                        .IsCanceled = Row(FieldName.IsCanceled)
                    End If
                    If Not IsDBNull(Row(FieldName.IsInGuardata)) Then
                        .IsInGuardata = Row(FieldName.IsInGuardata)
                    End If
                    If Not IsDBNull(Row(FieldName.IVAImporte)) Then
                        .IVAImporte = Row(FieldName.IVAImporte)
                    End If
                    If Not IsDBNull(Row(FieldName.JubilacionIngresoAcumulable)) Then
                        .JubilacionIngresoAcumulable = Row(FieldName.JubilacionIngresoAcumulable)
                    End If
                    If Not IsDBNull(Row(FieldName.JubilacionIngresoNoAcumulable)) Then
                        .JubilacionIngresoNoAcumulable = Row(FieldName.JubilacionIngresoNoAcumulable)
                    End If
                    If Not IsDBNull(Row(FieldName.JubilacionMontoDiario)) Then
                        .JubilacionMontoDiario = Row(FieldName.JubilacionMontoDiario)
                    End If
                    If Not IsDBNull(Row(FieldName.JubilacionTotalPacialidad)) Then
                        .JubilacionTotalPacialidad = Row(FieldName.JubilacionTotalPacialidad)
                    End If
                    If Not IsDBNull(Row(FieldName.JubilacionTotalPagado)) Then
                        .JubilacionTotalPagado = Row(FieldName.JubilacionTotalPagado)
                    End If
                    .Localidad = Row(FieldName.Localidad).ToString.Trim
                    .MetodoPago = Row(FieldName.MetodoPago).ToString.Trim
                    .Moneda = Row(FieldName.Moneda).ToString.Trim
                    If Not IsDBNull(Row(FieldName.MontoRecursoPropio)) Then
                        .MontoRecursoPropio = Row(FieldName.MontoRecursoPropio)
                    End If
                    .Municipio = Row(FieldName.Municipio).ToString.Trim
                    If Not IsDBNull(Row(FieldName.NoControl).ToString.Trim) Then
                        .NoControl = Row(FieldName.NoControl).ToString.Trim
                    End If
                    .NoExterior = Row(FieldName.NoExterior).ToString.Trim
                    .NoInterior = Row(FieldName.NoInterior).ToString.Trim
                    If Not IsDBNull(Row(FieldName.NumDiasPagados)) Then
                        .NumDiasPagados = Row(FieldName.NumDiasPagados)
                    End If
                    .NumEmpleado = Row(FieldName.NumEmpleado).ToString.Trim
                    .NumSeguridadSocial = Row(FieldName.NumSeguridadSocial).ToString.Trim
                    .OrigenRecurso = Row(FieldName.OrigenRecurso).ToString.Trim
                    .OtroPagoClave = Row(FieldName.OtroPagoClave).ToString.Trim
                    .OtroPagoConcepto = Row(FieldName.OtroPagoConcepto).ToString.Trim
                    If Not IsDBNull(Row(FieldName.OtroPagoImporte)) Then
                        .OtroPagoImporte = Row(FieldName.OtroPagoImporte)
                    End If
                    If Not IsDBNull(Row(FieldName.OtroPagoSubsidioCausado)) Then
                        .OtroPagoSubsidioCausado = Row(FieldName.OtroPagoSubsidioCausado)
                    End If
                    .Pais = Row(FieldName.Pais).ToString.Trim
                    .PeriodicidadPago = Row(FieldName.PeriodicidadPago).ToString.Trim
                    If Not IsDBNull(Row(FieldName.Procesado)) Then
                        .Procesado = Row(FieldName.Procesado)
                    End If
                    .Puesto = Row(FieldName.Puesto).ToString.Trim
                    .RazonSocial = Row(FieldName.RazonSocial).ToString.Trim
                    .Referencia = Row(FieldName.Referencia).ToString.Trim
                    .RegistroPatronal = Row(FieldName.RegistroPatronal).ToString.Trim
                    .RFC = Row(FieldName.RFC).ToString.Trim
                    .RfcPatronOrigen = Row(FieldName.RfcPatronOrigen).ToString.Trim
                    .RiesgoPuesto = Row(FieldName.RiesgoPuesto).ToString.Trim
                    If Not IsDBNull(Row(FieldName.SalarioBaseCotApor)) Then
                        .SalarioBaseCotApor = Row(FieldName.SalarioBaseCotApor)
                    End If
                    If Not IsDBNull(Row(FieldName.SalarioDiarioIntegrado)) Then
                        .SalarioDiarioIntegrado = Row(FieldName.SalarioDiarioIntegrado)
                    End If
                    If Not IsDBNull(Row(FieldName.SeparacionIngresoAcumulable)) Then
                        .SeparacionIngresoAcumulable = Row(FieldName.SeparacionIngresoAcumulable)
                    End If
                    If Not IsDBNull(Row(FieldName.SeparacionIngresoNoAcumulable)) Then
                        .SeparacionIngresoNoAcumulable = Row(FieldName.SeparacionIngresoNoAcumulable)
                    End If
                    If Not IsDBNull(Row(FieldName.SeparacionNumAniosServicio)) Then
                        .SeparacionNumAniosServicio = Row(FieldName.SeparacionNumAniosServicio)
                    End If
                    If Not IsDBNull(Row(FieldName.SeparacionTotalPagado)) Then
                        .SeparacionTotalPagado = Row(FieldName.SeparacionTotalPagado)
                    End If
                    If Not IsDBNull(Row(FieldName.SeparacionUltimoSueldoMensOrd)) Then
                        .SeparacionUltimoSueldoMensOrd = Row(FieldName.SeparacionUltimoSueldoMensOrd)
                    End If
                    .Serie = Row(FieldName.Serie).ToString.Trim
                    .Series_Folios = Row(FieldName.Series_Folios).ToString.Trim
                    .Sindicalizado = Row(FieldName.Sindicalizado).ToString.Trim
                    If Not IsDBNull(Row(FieldName.SubPorcentajeTiempo)) Then
                        .SubPorcentajeTiempo = Row(FieldName.SubPorcentajeTiempo)
                    End If
                    .SubRFCLabora = Row(FieldName.SubRFCLabora).ToString.Trim
                    If Not IsDBNull(Row(FieldName.Subtotal)) Then
                        .Subtotal = Row(FieldName.Subtotal)
                    End If
                    If Not IsDBNull(Row(FieldName.Sucursal)) Then
                        .Sucursal = Row(FieldName.Sucursal)
                    End If
                    .TipoContrato = Row(FieldName.TipoContrato).ToString.Trim
                    If Not IsDBNull(Row(FieldName.TipodeCambio)) Then
                        .TipodeCambio = Row(FieldName.TipodeCambio)
                    End If
                    .TipoHorasExtra = Row(FieldName.TipoHorasExtra).ToString.Trim
                    If Not IsDBNull(Row(FieldName.TipoIncapacidad)) Then
                        .TipoIncapacidad = Row(FieldName.TipoIncapacidad)
                    End If
                    .TipoJornada = Row(FieldName.TipoJornada).ToString.Trim
                    .TipoMovimiento = Row(FieldName.TipoMovimiento).ToString.Trim
                    .TipoNomina = Row(FieldName.TipoNomina).ToString.Trim
                    .TipoOtroPago = Row(FieldName.TipoOtroPago).ToString.Trim
                    .TipoPercepcion_Deduccion = Row(FieldName.TipoPercepcion_Deduccion).ToString.Trim
                    .TipoRegimen = Row(FieldName.TipoRegimen).ToString.Trim
                    If Not IsDBNull(Row(FieldName.Total)) Then
                        .Total = Row(FieldName.Total)
                    End If
                    .Version = Row(FieldName.Version).ToString.Trim
                End With

                ' The entity is fully populated at this point. There is no partial result, because
                ' any failing column access throws before the return.
                Return ReciboInfo

            Else
                ' Reached only when the row argument is Nothing. The message is in the same
                ' language as the other messages in this class.
                Throw New Exception("No recibí el objeto de datos para obtener la información.")
            End If

        End Function

        ''' <summary>
        ''' Marks every live row of the SAT receipts table for this payroll key as inactive by
        ''' negating its NUM_DOC, for example 15 becomes -15. Every query here keeps only NUM_DOC
        ''' &gt; 0, so negated rows drop out of all results while staying in the table. Any
        ''' exception is rethrown to the caller with the method name prefixed to its message.
        ''' </summary>
        Public Sub ChkIfIsInDB(ByVal claveNomina As String)

            Try

                ' The SAT variant of the book is targeted here: with the base name gRecibos, the
                ' lookup is for gRecibosSAT. Its result overwrites the shared field.
                HeaderTableName = New CLS_MAESTRA() With {.ConnectionString = m_ConnectionString}.GetHeaderTableName(BookName & "SAT")

                ' Filtering on NUM_DOC > 0 keeps the call from flipping rows back: a second call
                ' finds no positive rows for the key, so -15 stays -15. The quote-doubled key is
                ' compared against CLAVENOMINASAT, a column name written directly here rather than
                ' taken from FieldName.
                SqlHelper.ExecuteNonQuery(String.Format("IF (SELECT COUNT(NUM_DOC) FROM {0} WHERE CLAVENOMINASAT = '{1}' AND NUM_DOC > 0) > 0 BEGIN" & vbCrLf &
                                                         " UPDATE {0} SET NUM_DOC = (NUM_DOC * (-1)) WHERE CLAVENOMINASAT = '{1}' AND NUM_DOC > 0;" & vbCrLf &
                                                         "END", HeaderTableName, Replace(claveNomina, "'", "''")), m_ConnectionString)


            Catch ex As Exception
                ' Only the message text is carried into the new exception. The original exception
                ' is not attached as InnerException.
                Throw New Exception(String.Format("ChkIfIsInDB: {0}", ex.Message))
            End Try

        End Sub

        ''' <summary>
        ''' Links every live receipt row for a payroll key to the live comprobante row carrying a
        ''' given UUID. It then stamps the same payroll key onto the gMaestra row with that UUID.
        ''' Both updates go to the server as one batch.
        ''' </summary>
        Public Sub ActualizarComprobanteIdXUUID(ByVal ClaveNomina As String, ByVal uuid As String)

            ' This CLS_MAESTRA gets no ConnectionString, so all four lookups below run without
            ' this instance's ConnectionString.
            Dim lnComp As New CLS_MAESTRA

            HeaderTableName = lnComp.GetHeaderTableName(BookName)

            ' Three names are resolved: the receipts table (stored in the field), the gMaestra
            ' table for the second update, and the gComprobanteENC table. The book id of the
            ' gComprobanteENC table is then found from its table name.
            Dim CFDHeaderTableName As String = lnComp.GetHeaderTableName("gMaestra")
            Dim HeaderComprobantesTableName As String = lnComp.GetHeaderTableName("gComprobanteENC")
            Dim HeaderComprobantesBookId As Integer = lnComp.GetBookIdbyTableName(HeaderComprobantesTableName)

            ' Both values are quote-doubled once and reused in both statements.
            Dim safeClaveNomina As String = Replace(ClaveNomina, "'", "''")
            Dim safeUuid As String = Replace(uuid, "'", "''")

            ' In the first statement, COMPROBANTEID comes from a TOP 1 subquery with no ORDER BY,
            ' so one arbitrary live match is used when several share the UUID. With no match, the
            ' column becomes NULL. For example, a comprobante row with NUM_DOC 320 in a book with
            ' id 12 sets COMPROBANTEBOOKID=12 and COMPROBANTEID=320 on every live receipt with
            ' that key. The statements are joined by a line feed, and the second updates gMaestra
            ' rows by UUID regardless of NUM_DOC.
            SqlHelper.ExecuteNonQuery(String.Format("UPDATE {0} SET {0}.COMPROBANTEBOOKID={2}, {0}.COMPROBANTEID=(SELECT TOP 1 {1}.NUM_DOC FROM {1} WHERE {1}.UUID='{4}' AND {1}.NUM_DOC > 0) WHERE {0}.NUM_DOC > 0 AND {0}.CLAVENOMINA='{3}';", HeaderTableName, HeaderComprobantesTableName, HeaderComprobantesBookId, safeClaveNomina, safeUuid) & vbLf &
                                        String.Format("UPDATE {0} SET ClaveNomina='{1}' WHERE UUID='{2}' ;", CFDHeaderTableName, safeClaveNomina, safeUuid), [GLOBAL].CONFIG.SystemConnectionString)

        End Sub

        ''' <summary>
        ''' Crear indice en la tabla de recibos.
        ''' </summary>
        ''' <returns></returns>
        Public Function CreateIdComprobanteIndex() As Boolean

            Dim ComprobantesInfo As New EntityObjects.CLS_gComprobanteInfo

            Dim lnComp As New CLS_MAESTRA With {.ConnectionString = m_ConnectionString}

            ' The name comes from Functions.GetHeaderTableName rather than from a CLS_MAESTRA
            ' instance. An empty result is treated as a missing table.
            HeaderTableName = Functions.GetHeaderTableName(BookName)

            If Not String.IsNullOrEmpty(HeaderTableName) Then

                Dim str As New StringBuilder

                ' The sysindexes check makes the call repeatable: once idx_<table>_IdComprobante
                ' exists, later calls run the batch without creating anything. For a table T1, the
                ' index is named idx_T1_IdComprobante.
                str.AppendLine(String.Format("IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'idx_{0}_IdComprobante')", HeaderTableName))
                ' The index covers the ComprobanteId column, which is the column FindBy filters on
                ' when ComprobanteId is set.
                str.AppendLine(String.Format("create index [idx_{0}_IdComprobante] ON [dbo].[{0}] ([{1}])", HeaderTableName, FieldName.ComprobanteId))

                ' Runs with the 900 argument used by the other long queries here. The method
                ' returns True only after the batch completes, so a server error surfaces as an
                ' exception instead of False.
                SqlHelper.ExecuteNonQuery(str.ToString, ConnectionString, 900)
                Return True
            Else
                ' Throws instead of returning False, so this method never returns False.
                Throw New Exception(String.Format("No fue posible encontrar la tabla del book [{0}].", BookName))
            End If

        End Function

        ''' <summary>
        ''' Crear indice en la tabla de recibos.
        ''' </summary>
        ''' <returns></returns>
        Public Function CreateClaveNominaIndex() As Boolean

            Dim lnComp As New CLS_MAESTRA With {.ConnectionString = m_ConnectionString}

            ' Resolved the same way as in CreateIdComprobanteIndex. It differs only in the column
            ' indexed.
            HeaderTableName = Functions.GetHeaderTableName(BookName)

            If Not String.IsNullOrEmpty(HeaderTableName) Then

                Dim str As New StringBuilder

                ' Guarded by name in the same way, so creating idx_<table>_ClaveNomina is skipped
                ' once it exists. The ClaveNomina column is the one ActualizarComprobanteIdXUUID
                ' filters on.
                str.AppendLine(String.Format("IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'idx_{0}_ClaveNomina')", HeaderTableName))
                str.AppendLine(String.Format("create index [idx_{0}_ClaveNomina] ON [dbo].[{0}] ([{1}])", HeaderTableName, FieldName.ClaveNomina))

                ' Same execution rules as the other index method: True on success, an exception on
                ' failure.
                SqlHelper.ExecuteNonQuery(str.ToString, ConnectionString, 900)
                Return True
            Else
                Throw New Exception(String.Format("No fue posible encontrar la tabla del book [{0}].", BookName))
            End If

        End Function

        ''' <summary>
        ''' Lists the live "Recibos de Nómina" rows of gMaestra for one Anio/Mes, joined to employee
        ''' data. Cancelled rows are included unless GetCancelled is False.
        ''' </summary>
        Public Function GetRecibosNominas(ByVal Anio As Integer, ByVal Mes As String, Optional ByVal GetCancelled As Boolean = True) As DataTable

            Try

                Dim lnComp As New CLS_MAESTRA
                ' This local hides the class field. The CLS_MAESTRA used here gets no
                ' ConnectionString, although the query itself runs on ConnectionString.
                Dim HeaderTableName As String = lnComp.GetHeaderTableName("gMaestra")
                Dim HeaderEUserTableName As String = lnComp.GetHeaderTableName("eEmployee")

                Dim CancelacionFilter As String = String.Empty

                If Not GetCancelled Then
                    ' NULL in Cancelado counts as not cancelled. With GetCancelled False, only
                    ' rows where Cancelado is NULL or 0 remain.
                    CancelacionFilter = " and isnull(A.Cancelado,0)=0"
                End If

                Dim CmdText As String = String.Empty

                CmdText &= String.Format("select A.NUM_DOC as [Id],B.NumEmpleado,A.RFCReceptor,A.RazonSocialReceptor,B.Departamento,A.Serie,A.Folio, {0}", vbCrLf)
                CmdText &= String.Format("A.UUID,A.Total,A.FechaFacturacion,A.FechaTimbrado,A.IdPDF,A.TipoNomina,A.PeriodicidadPago,A.FechaPago, {0}", vbCrLf)
                ' The same NULL-as-0 rule gives callers a non-null bit column named Cancelado.
                CmdText &= String.Format("CAST(isnull(A.Cancelado,0) AS BIT) as [Cancelado] {0}", vbCrLf)
                ' The left join keeps receipts that have no matching employee, leaving NumEmpleado
                ' and Departamento NULL. B.NUM_DOC>0 sits in the ON clause so that a retired
                ' employee row also yields NULLs instead of removing the receipt. If several live
                ' employee rows share one RFC, the receipt appears once for each of them.
                CmdText &= String.Format("from {0} as [A] left outer join {1} as [B] on B.NUM_DOC>0 and A.RFCReceptor = B.RFC {2}", HeaderTableName, HeaderEUserTableName, vbCrLf)
                ' Anio is compared as a number and Mes as quoted text against the stored Mes
                ' column. The Origen literal must match the stored text exactly, accent included.
                CmdText &= String.Format("where A.NUM_DOC>0{0} and A.Anio = {1} and A.Mes = '{2}' and A.Origen = 'Recibos de Nómina'", CancelacionFilter, Anio, Replace(Mes, "'", "''"))

                Return SqlHelper.ExecuteDatatable(CmdText, ConnectionString, 900)

            Catch ex As Exception
                Throw New Exception(String.Format("GetRecibosNominas: {0}", ex.Message))
            End Try

        End Function

        ''' <summary>
        ''' Same result shape as GetRecibosNominas, but the period comes from the FechaPago date
        ''' rather than from the stored Anio and Mes columns.
        ''' </summary>
        Public Function GetRecibosNominasByFechaPago(ByVal Anio As Integer, ByVal Mes As Integer, Optional ByVal GetCancelled As Boolean = True) As DataTable

            Try

                Dim lnComp As New CLS_MAESTRA
                Dim HeaderTableName As String = lnComp.GetHeaderTableName("gMaestra")
                Dim HeaderEUserTableName As String = lnComp.GetHeaderTableName("eEmployee")

                Dim CancelacionFilter As String = String.Empty

                If Not GetCancelled Then
                    CancelacionFilter = " and isnull(A.Cancelado,0)=0"
                End If

                Dim CmdText As String = String.Empty

                CmdText &= String.Format("select A.NUM_DOC as [Id],B.NumEmpleado,A.RFCReceptor,A.RazonSocialReceptor,B.Departamento,A.Serie,A.Folio, {0}", vbCrLf)
                CmdText &= String.Format("A.UUID,A.Total,A.FechaFacturacion,A.FechaTimbrado,A.IdPDF,A.TipoNomina,A.PeriodicidadPago,A.FechaPago, {0}", vbCrLf)
                CmdText &= String.Format("CAST(isnull(A.Cancelado,0) AS BIT) as [Cancelado] {0}", vbCrLf)
                CmdText &= String.Format("from {0} as [A] left outer join {1} as [B] on B.NUM_DOC>0 and A.RFCReceptor = B.RFC {2}", HeaderTableName, HeaderEUserTableName, vbCrLf)
                ' Mes is an Integer here, so Mes = 3 keeps rows whose FechaPago falls in the third
                ' month of year Anio. Rows with a NULL FechaPago never match.
                CmdText &= String.Format("where A.NUM_DOC>0{0} and YEAR(A.FechaPago) = {1} AND MONTH(A.FechaPago) = {2} and A.Origen = 'Recibos de Nómina'", CancelacionFilter, Anio, Mes)

                Return SqlHelper.ExecuteDatatable(CmdText, ConnectionString, 900)

            Catch ex As Exception
                ' The message prefix names GetRecibosNominas, so an error from this method reads
                ' the same as one from that method.
                Throw New Exception(String.Format("GetRecibosNominas: {0}", ex.Message))
            End Try

        End Function

        ''' <summary>
        ''' Receipts of one employee for a year, selected by employee number and RFC, with an
        ''' optional month.
        ''' </summary>
        Public Function GetRecibosNominasByNumEmpleadoAndRFC(ByVal Anio As Integer, ByVal NumEmpleado As String, ByVal RFC As String, Optional ByVal GetCancelled As Boolean = True, Optional ByVal Mes As String = "") As DataTable

            Try

                ' Unlike the sibling methods, this lookup receives this instance's
                ' ConnectionString.
                Dim lnComp As New CLS_MAESTRA With {.ConnectionString = ConnectionString}

                Dim HeaderTableName As String = lnComp.GetHeaderTableName("gMaestra")
                Dim HeaderEUserTableName As String = lnComp.GetHeaderTableName("eEmployee")
                Dim CancelacionFilter As String = String.Empty
                Dim MesFilter As String = String.Empty

                If Not GetCancelled Then
                    CancelacionFilter = " and isnull(A.Cancelado,0)=0"
                End If

                ' An empty or Nothing Mes adds no month filter, which yields the whole year.
                ' Otherwise the text is matched against A.Mes.
                If Not String.IsNullOrEmpty(Mes) Then
                    MesFilter = String.Format(" and A.Mes = '{0}'", Replace(Mes, "'", "''"))
                End If

                Dim CmdText As String = String.Empty

                ' Adds CVE_BLOQ at the front and Mes at the end of the shared column list. Callers
                ' therefore get two more columns than GetRecibosNominas returns.
                CmdText &= String.Format("select A.CVE_BLOQ,A.NUM_DOC as [Id],B.NumEmpleado,A.RFCReceptor,A.RazonSocialReceptor,B.Departamento,A.Serie,A.Folio, {0}", vbCrLf)
                CmdText &= String.Format("A.UUID,A.Total,A.FechaFacturacion,A.FechaTimbrado,A.IdPDF,A.TipoNomina,A.PeriodicidadPago,A.FechaPago, {0}", vbCrLf)
                CmdText &= String.Format("CAST(isnull(A.Cancelado,0) AS BIT) as [Cancelado] {0}, A.Mes ", vbCrLf)
                CmdText &= String.Format("from {0} as [A] left outer join {1} as [B] on B.NUM_DOC>0 and A.RFCReceptor = B.RFC {2}", HeaderTableName, HeaderEUserTableName, vbCrLf)
                ' Both identity values are quote-doubled. A row must match both NumEmpleado and
                ' RFCReceptor to be returned.
                CmdText &= String.Format("where A.NUM_DOC>0{0} and A.Anio = {1}{2} and A.Origen = 'Recibos de Nómina' and NumEmpleado='{3}' and RFCReceptor='{4}'", CancelacionFilter, Anio, MesFilter, Replace(NumEmpleado, "'", "''"), Replace(RFC, "'", "''"))

                Return SqlHelper.ExecuteDatatable(CmdText, ConnectionString, 900)

            Catch ex As Exception
                Throw New Exception(String.Format("GetRecibosNominasByNumEmpleadoAndRFC: {0}", ex.Message))
            End Try

        End Function

        ''' <summary>
        ''' SAT counterpart of GetRecibosNominas. It reads gMaestraSAT and filters on that table's
        ''' SAT-suffixed columns.
        ''' </summary>
        Public Function GetRecibosNominasSAT(ByVal Anio As Integer, ByVal Mes As String, Optional ByVal GetCancelled As Boolean = True) As DataTable

            Try

                Dim lnComp As New CLS_MAESTRA
                ' Both lookups use a CLS_MAESTRA without this instance's ConnectionString.
                Dim HeaderTableName As String = lnComp.GetHeaderTableName("gMaestraSAT")
                Dim HeaderEUserTableName As String = lnComp.GetHeaderTableName("eEmployee")

                Dim CancelacionFilter As String = String.Empty

                If Not GetCancelled Then
                    ' The cancellation rule reads CanceladoSAT, with NULL counted as not
                    ' cancelled.
                    CancelacionFilter = " and isnull(A.CanceladoSAT,0)=0"
                End If

                Dim sSQL As String = String.Empty

                ' Each SAT column is aliased back to its unsuffixed name. The returned table
                ' therefore has the same column names as GetRecibosNominas, so callers can handle
                ' both alike.
                sSQL &= String.Format("select A.NUM_DOC as [Id],B.NumEmpleado as NumEmpleado,A.RFCReceptorSAT as RFCReceptor,A.RazonSocialReceptorSAT as RazonSocialReceptor,B.Departamento as Departamento,A.SerieSAT as Serie,A.FolioSAT as Folio, {0}", vbCrLf)
                sSQL &= String.Format("A.UUIDSAT as UUID,A.TotalSAT as Total,A.FechaFacturacionSAT as FechaFacturacion,A.FechaTimbradoSAT as FechaTimbrado,A.IdPDFSAT as IdPDF,A.TipoNominaSAT as TipoNomina,A.PeriodicidadPagoSAT as PeriodicidadPago,A.FechaPagoSAT as FechaPago, {0}", vbCrLf)
                sSQL &= String.Format("CAST(isnull(A.CanceladoSAT,0) AS BIT) as [Cancelado] {0}", vbCrLf)
                sSQL &= String.Format("from {0} as [A] left outer join {1} as [B] on B.NUM_DOC>0 and A.RFCReceptorSAT = B.RFC {2}", HeaderTableName, HeaderEUserTableName, vbCrLf)
                ' Year, month and origin are matched against AnioSAT, MesSAT and OrigenSAT. Mes is
                ' quoted and quote-doubled as in the non-SAT version.
                sSQL &= String.Format("where A.NUM_DOC>0{0} and A.AnioSAT = {1} and A.MesSAT = '{2}' and A.OrigenSAT = 'Recibos de Nómina'", CancelacionFilter, Anio, Replace(Mes, "'", "''"))

                LORVAVEX.PROCNASA.BusinessLayer.CLS_FileAccess.WriteTextFile("SQLNomina.txt", sSQL)

                Return SqlHelper.ExecuteDatatable(sSQL, ConnectionString, 900)

            Catch ex As Exception
                Throw New Exception(String.Format("GetRecibosNominas: {0}", ex.Message))
            End Try

        End Function

        ''' <summary>
        ''' SAT counterpart of GetRecibosNominasByFechaPago, with the period taken from
        ''' FechaPagoSAT.
        ''' </summary>
        Public Function GetRecibosNominasSATByFechaPago(ByVal Anio As Integer, ByVal Mes As Integer, Optional ByVal GetCancelled As Boolean = True) As DataTable

            Try

                Dim lnComp As New CLS_MAESTRA
                Dim HeaderTableName As String = lnComp.GetHeaderTableName("gMaestraSAT")
                Dim HeaderEUserTableName As String = lnComp.GetHeaderTableName("eEmployee")

                Dim CancelacionFilter As String = String.Empty

                If Not GetCancelled Then
                    CancelacionFilter = " and isnull(A.CanceladoSAT,0)=0"
                End If

                Dim CmdText As String = String.Empty

                CmdText &= String.Format("select A.NUM_DOC as [Id],B.NumEmpleado as NumEmpleado,A.RFCReceptorSAT as RFCReceptor,A.RazonSocialReceptorSAT as RazonSocialReceptor,B.Departamento as Departamento,A.SerieSAT as Serie,A.FolioSAT as Folio, {0}", vbCrLf)
                CmdText &= String.Format("A.UUIDSAT as UUID,A.TotalSAT as Total,A.FechaFacturacionSAT as FechaFacturacion,A.FechaTimbradoSAT as FechaTimbrado,A.IdPDFSAT as IdPDF,A.TipoNominaSAT as TipoNomina,A.PeriodicidadPagoSAT as PeriodicidadPago,A.FechaPagoSAT as FechaPago, {0}", vbCrLf)
                CmdText &= String.Format("CAST(isnull(A.CanceladoSAT,0) AS BIT) as [Cancelado] {0}", vbCrLf)
                CmdText &= String.Format("from {0} as [A] left outer join {1} as [B] on B.NUM_DOC>0 and A.RFCReceptorSAT = B.RFC {2}", HeaderTableName, HeaderEUserTableName, vbCrLf)
                ' Mes = 3 keeps rows whose FechaPagoSAT is in the third month of year Anio. Rows
                ' with NULL dates are excluded.
                CmdText &= String.Format("where A.NUM_DOC>0{0} and YEAR(A.FechaPagoSAT) = {1} AND MONTH(A.FechaPagoSAT) = {2} and A.OrigenSAT = 'Recibos de Nómina'", CancelacionFilter, Anio, Mes)

                Return SqlHelper.ExecuteDatatable(CmdText, ConnectionString, 900)

            Catch ex As Exception
                Throw New Exception(String.Format("GetRecibosNominas: {0}", ex.Message))
            End Try

        End Function

        ''' <summary>
        ''' Fetches the UUID and XML columns of gMaestra rows whose UUID appears in the first column
        ''' of the given table. Retired rows are not filtered out here.
        ''' </summary>
        Public Function GetXMLgMaestra(ByVal UUIDs As DataTable) As DataTable

            Try

                ' A Nothing or empty table skips the query and returns Nothing, not an empty
                ' DataTable.
                If UUIDs IsNot Nothing AndAlso UUIDs.Rows.Count > 0 Then

                    Dim cmdWHERE As String = String.Empty

                    ' Builds the IN list from column 0 of each row, with a comma before every
                    ' entry after the first. Rows holding a'b and c give 'a''b','c'.
                    For Each rUUIDs As DataRow In UUIDs.Rows
                        If String.IsNullOrEmpty(cmdWHERE) Then
                            cmdWHERE &= String.Format("'{0}'", Replace(rUUIDs(0).ToString, "'", "''"))
                        Else
                            cmdWHERE &= String.Format(",'{0}'", Replace(rUUIDs(0).ToString, "'", "''"))
                        End If
                    Next

                    If Not String.IsNullOrEmpty(cmdWHERE) Then

                        ' The CLS_MAESTRA used for the lookup gets no ConnectionString, while the
                        ' query below uses ConnectionString.
                        Dim HeaderTableName As String = New CLS_MAESTRA().GetHeaderTableName("gMaestra")

                        ' Every row is placed in one IN list, so the statement grows with the
                        ' number of UUIDs. Duplicate UUIDs in the input do not duplicate output
                        ' rows.
                        Return SqlHelper.ExecuteDatatable(String.Format("select UUID, XML from {0} where UUID in ({1})", HeaderTableName, cmdWHERE), ConnectionString)

                    End If

                End If

            Catch ex As Exception
                Throw New Exception(String.Format("GetXMLgMaestra: {0}", ex.Message))
            End Try

            ' Reached for empty input. Failures inside the Try are rethrown with the method name
            ' prefixed instead.
            Return Nothing

        End Function

        ''' <summary>
        ''' Same query as GetXMLgMaestra. The difference is that the table-name lookup runs on this
        ''' instance's ConnectionString.
        ''' </summary>
        Public Function GetXMLgMaestraForKiosko(ByVal UUIDs As DataTable) As DataTable

            Try

                If UUIDs IsNot Nothing AndAlso UUIDs.Rows.Count > 0 Then

                    Dim cmdWHERE As String = String.Empty

                    For Each rUUIDs As DataRow In UUIDs.Rows
                        If String.IsNullOrEmpty(cmdWHERE) Then
                            cmdWHERE &= String.Format("'{0}'", Replace(rUUIDs(0).ToString, "'", "''"))
                        Else
                            cmdWHERE &= String.Format(",'{0}'", Replace(rUUIDs(0).ToString, "'", "''"))
                        End If
                    Next

                    If Not String.IsNullOrEmpty(cmdWHERE) Then

                        ' Passing ConnectionString here means both the table-name lookup and the
                        ' query use this instance's connection.
                        Dim HeaderTableName As String = New CLS_MAESTRA() With {.ConnectionString = ConnectionString}.GetHeaderTableName("gMaestra")

                        Return SqlHelper.ExecuteDatatable(String.Format("select UUID, XML from {0} where UUID in ({1})", HeaderTableName, cmdWHERE), ConnectionString)

                    End If

                End If

            Catch ex As Exception
                Throw New Exception(String.Format("GetXMLgMaestraForKiosko: {0}", ex.Message))
            End Try

            Return Nothing

        End Function

        ''' <summary>
        ''' SAT counterpart of GetXMLgMaestra. It matches the input UUIDs against UUIDSAT in
        ''' gMaestraSAT.
        ''' </summary>
        Public Function GetXMLgMaestraSAT(ByVal UUIDs As DataTable) As DataTable

            Try

                If UUIDs IsNot Nothing AndAlso UUIDs.Rows.Count > 0 Then

                    Dim cmdWHERE As String = String.Empty

                    For Each rUUIDs As DataRow In UUIDs.Rows
                        If String.IsNullOrEmpty(cmdWHERE) Then
                            cmdWHERE &= String.Format("'{0}'", Replace(rUUIDs(0).ToString, "'", "''"))
                        Else
                            cmdWHERE &= String.Format(",'{0}'", Replace(rUUIDs(0).ToString, "'", "''"))
                        End If
                    Next

                    If Not String.IsNullOrEmpty(cmdWHERE) Then

                        Dim HeaderTableName As String = New CLS_MAESTRA().GetHeaderTableName("gMaestraSAT")

                        ' UUIDSAT and XMLSAT are aliased to UUID and XML, so callers read the
                        ' result with the same column names as GetXMLgMaestra.
                        Return SqlHelper.ExecuteDatatable(String.Format("select UUIDSAT as [UUID], XMLSAT as [XML] from {0} where UUIDSAT in ({1})", HeaderTableName, cmdWHERE), ConnectionString)

                    End If

                End If

            Catch ex As Exception
                Throw New Exception(String.Format("GetXMLgMaestraSAT: {0}", ex.Message))
            End Try

            Return Nothing

        End Function

#End Region

    End Class
End Namespace
