Imports LORVAVEX.MINETRA.CoreFoundation.Common
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks

Namespace DataLayer
''' <summary>
''' Reads and writes SAT viewer summary rows in the BookName table, runs two stored-procedure
''' reports, and keeps a set of project variables used for viewer generation. Entities go out
''' through GetListValues into InsertinBook and UpdateinBook. They come back through SQL text built
''' in GetSimpleDatatableBy, run by SqlHelper, then turned into CLS_VisoresSATInfo objects by
''' GetEntityObject. The sign of NUM_DOC is the shared state: Delete and DeleteAll negate it, and
''' GetSimpleDatatableBy returns only rows where it is positive. SQL and report methods use the
''' instance ConnectionString, while the project-variable methods create CLS_ProjectVariableBAL
''' without passing it.
''' </summary>
Public Class CLS_VisoresSATDAL
    ''' <summary>
    ''' Every SQL statement and book call against the summary table goes through this constant,
    ''' except DestroyBeforeLastUpdate, whose batch names VISORESSAT_ENC literally. Changing the
    ''' constant therefore does not change that batch.
    ''' </summary>
    Public Const BookName As String = "VisoresSAT_ENC"
    Public Const BookNameDet As String = "VisoresSAT_DET"
    ''' <summary>
    ''' Backing store for ConnectionString. It stays Nothing unless the constructor finds a
    ''' configured string or a caller assigns one.
    ''' </summary>
    Private _ConnectionString As String
    ''' <summary>
    ''' The SQL methods and both CLS_ReportBAL instances read this value at call time, so changing
    ''' it between calls sends later queries elsewhere. None of the project-variable methods read
    ''' it.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return _ConnectionString
        End Get
        Set(ByVal value As String)
            _ConnectionString = value
        End Set
    End Property
    ''' <summary>
    ''' The connection string is taken from the global config only when that config exists and its
    ''' string is non-empty. Otherwise it stays Nothing and must be set before any query runs.
    ''' </summary>
    Public Sub New()
        ' AndAlso short-circuits, so SystemConnectionString is read only after CONFIG is known to
        ' exist.
        If LORVAVEX.PROCNASA.[GLOBAL].CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty(LORVAVEX.PROCNASA.[GLOBAL].CONFIG.SystemConnectionString) Then
            ConnectionString = LORVAVEX.PROCNASA.[GLOBAL].CONFIG.SystemConnectionString
        End If
    End Sub

    ''' <summary>
    ''' Wraps the value in single quotes and doubles any embedded quote, so O'Neil becomes
    ''' 'O''Neil'. Nothing becomes two quotes with nothing between them.
    ''' </summary>
    Private Shared Function ToSqlText(Value As String) As String
        ' Callers place the result in the WHERE clause as it is. Adding quotes around it as well
        ' would turn abc into ''abc''.
        Return "'" & If(Value, "").Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Text columns and EJERCICIO are always sent. Numeric totals are added only when they hold a
    ''' value, so a null total is left out of the list rather than written as zero.
    ''' </summary>
    Private Function GetListValues(ObjInfo As CLS_VisoresSATInfo) _
    As List(Of CLS_FieldValues)
        ' The seven fixed entries go in unconditionally, so the list never has fewer than seven
        ' entries, and it has thirty-three when all twenty-six totals hold values. Id is not among
        ' them: Update passes it separately and Insert sends none. Column names here must match
        ' the ones GetSimpleDatatableBy selects and GetEntityObject reads.
        Dim FldValues As New List(Of CLS_FieldValues) From {
            New CLS_FieldValues("FACTURA_DIRECCION", ObjInfo.FacturaDireccion, FieldType.TEXTO),
            New CLS_FieldValues("CFDI_TIPO", ObjInfo.CFDITipo, FieldType.TEXTO),
            New CLS_FieldValues("REGIMEN", ObjInfo.Regimen, FieldType.TEXTO),
            New CLS_FieldValues("METODO_DE_PAGO", ObjInfo.MetodoDePago, FieldType.TEXTO),
            New CLS_FieldValues("CON_LEYENDA_FISCAL_PODEBI", ObjInfo.ConLeyendaFiscalPODEBI, FieldType.TEXTO),
            New CLS_FieldValues("EJERCICIO", ObjInfo.Ejercicio, FieldType.NUMERO),
            New CLS_FieldValues("PERIODO", ObjInfo.Periodo, FieldType.TEXTO)
        }

        ' HasValue is checked before .Value, so unwrapping never throws. Each total below repeats
        ' this guard and appends its entry after the fixed ones, in the order written.
        If ObjInfo.Canceladas.HasValue Then
            FldValues.Add(New CLS_FieldValues("CANCELADAS", ObjInfo.Canceladas.Value, FieldType.NUMERO))
        End If

        If ObjInfo.Vigentes.HasValue Then
            FldValues.Add(New CLS_FieldValues("VIGENTES", ObjInfo.Vigentes.Value, FieldType.NUMERO))
        End If

        If ObjInfo.CFDITotal.HasValue Then
            FldValues.Add(New CLS_FieldValues("CFDI_TOTAL", ObjInfo.CFDITotal.Value, FieldType.NUMERO))
        End If

        ' ImportePagadoSinImpuesto, singular, is written to IMPORTE_PAGADO_SIN_IMPUESTOS, plural.
        ' The same pairing appears in the filter and in the row mapping, so a rename must touch
        ' all three places.
        If ObjInfo.IngresosCobradosSinImpuestos.HasValue Then
            FldValues.Add(New CLS_FieldValues("INGRESOS_COBRADOS_SIN_IMPUESTOS", ObjInfo.IngresosCobradosSinImpuestos.Value, FieldType.NUMERO))
        End If

        If ObjInfo.ImportePagadoSinImpuesto.HasValue Then
            FldValues.Add(New CLS_FieldValues("IMPORTE_PAGADO_SIN_IMPUESTOS", ObjInfo.ImportePagadoSinImpuesto.Value, FieldType.NUMERO))
        End If

        If ObjInfo.ImportePagado.HasValue Then
            FldValues.Add(New CLS_FieldValues("IMPORTE_PAGADO", ObjInfo.ImportePagado.Value, FieldType.NUMERO))
        End If

        If ObjInfo.Subtotal.HasValue Then
            FldValues.Add(New CLS_FieldValues("SUBTOTAL", ObjInfo.Subtotal.Value, FieldType.NUMERO))
        End If

        If ObjInfo.Descuento.HasValue Then
            FldValues.Add(New CLS_FieldValues("DESCUENTO", ObjInfo.Descuento.Value, FieldType.NUMERO))
        End If

        If ObjInfo.SubtotalNeto.HasValue Then
            FldValues.Add(New CLS_FieldValues("SUBTOTAL_NETO", ObjInfo.SubtotalNeto.Value, FieldType.NUMERO))
        End If

        If ObjInfo.Total.HasValue Then
            FldValues.Add(New CLS_FieldValues("TOTAL", ObjInfo.Total.Value, FieldType.NUMERO))
        End If

        If ObjInfo.RetenidoISR.HasValue Then
            FldValues.Add(New CLS_FieldValues("RET_ISR", ObjInfo.RetenidoISR.Value, FieldType.NUMERO))
        End If

        If ObjInfo.RetenidoIVA.HasValue Then
            FldValues.Add(New CLS_FieldValues("RET_IVA", ObjInfo.RetenidoIVA.Value, FieldType.NUMERO))
        End If

        If ObjInfo.RetenidoIEPS.HasValue Then
            FldValues.Add(New CLS_FieldValues("RET_IEPS", ObjInfo.RetenidoIEPS.Value, FieldType.NUMERO))
        End If

        If ObjInfo.RetenidoTotal.HasValue Then
            FldValues.Add(New CLS_FieldValues("RET_TOTAL", ObjInfo.RetenidoTotal.Value, FieldType.NUMERO))
        End If

        ' The tax totals below follow the same rule. Property names map to shortened TRAS_
        ' columns, for example TrasladadoIVABase16 to TRAS_IVA_BASE_16.
        If ObjInfo.TrasladadoIVABasePODEBI.HasValue Then
            FldValues.Add(New CLS_FieldValues("TRAS_IVA_BASE_PODEBI", ObjInfo.TrasladadoIVABasePODEBI.Value, FieldType.NUMERO))
        End If

        If ObjInfo.TrasladadoIVABaseNoObjeto.HasValue Then
            FldValues.Add(New CLS_FieldValues("TRAS_IVA_BASE_NO_OBJETO", ObjInfo.TrasladadoIVABaseNoObjeto.Value, FieldType.NUMERO))
        End If

        If ObjInfo.TrasladadoIVABaseExento.HasValue Then
            FldValues.Add(New CLS_FieldValues("TRAS_IVA_BASE_EXENTO", ObjInfo.TrasladadoIVABaseExento.Value, FieldType.NUMERO))
        End If

        If ObjInfo.TrasladadoIVABase0.HasValue Then
            FldValues.Add(New CLS_FieldValues("TRAS_IVA_BASE_0", ObjInfo.TrasladadoIVABase0.Value, FieldType.NUMERO))
        End If

        If ObjInfo.TrasladadoIVABase8.HasValue Then
            FldValues.Add(New CLS_FieldValues("TRAS_IVA_BASE_8", ObjInfo.TrasladadoIVABase8.Value, FieldType.NUMERO))
        End If

        If ObjInfo.TrasladadoIVABase16.HasValue Then
            FldValues.Add(New CLS_FieldValues("TRAS_IVA_BASE_16", ObjInfo.TrasladadoIVABase16.Value, FieldType.NUMERO))
        End If

        If ObjInfo.TrasladadoIVAImpuesto8.HasValue Then
            FldValues.Add(New CLS_FieldValues("TRAS_IVA_IMPUESTO_8", ObjInfo.TrasladadoIVAImpuesto8.Value, FieldType.NUMERO))
        End If

        If ObjInfo.TrasladadoIVAImpuesto16.HasValue Then
            FldValues.Add(New CLS_FieldValues("TRAS_IVA_IMPUESTO_16", ObjInfo.TrasladadoIVAImpuesto16.Value, FieldType.NUMERO))
        End If

        If ObjInfo.TrasladadoIVA.HasValue Then
            FldValues.Add(New CLS_FieldValues("TRAS_IVA", ObjInfo.TrasladadoIVA.Value, FieldType.NUMERO))
        End If

        If ObjInfo.TrasladadoIEPSBase.HasValue Then
            FldValues.Add(New CLS_FieldValues("TRAS_IEPS_BASE", ObjInfo.TrasladadoIEPSBase.Value, FieldType.NUMERO))
        End If

        If ObjInfo.TrasladadoIEPSImpuesto.HasValue Then
            FldValues.Add(New CLS_FieldValues("TRAS_IEPS_IMPUESTO", ObjInfo.TrasladadoIEPSImpuesto.Value, FieldType.NUMERO))
        End If

        If ObjInfo.TrasladadoTotal.HasValue Then
            FldValues.Add(New CLS_FieldValues("TRAS_TOTAL", ObjInfo.TrasladadoTotal.Value, FieldType.NUMERO))
        End If

        ' A total set to zero is still sent as zero. Only Nothing leaves its column out of the
        ' list.
        Return FldValues
    End Function

#Region "DataTable"
    ''' <summary>
    ''' Builds a filter from every property that differs from a fresh default instance. A default
    ''' instance therefore returns all active rows.
    ''' </summary>
    Public Function GetSimpleDatatableBy(ObjInfo As CLS_VisoresSATInfo) As DataTable
        ' DT is assigned only at the end of the Try block, and any failure on the way rethrows.
        ' Return DT is therefore reached only with the table SqlHelper gave back.
        Dim DT As DataTable
        Try
            ' A Nothing argument fails before any SQL is built. For an instance of this class, the
            ' Catch turns the message into CLS_VisoresSATDAL.GetSimpleDatatableBy: Sin datos en la
            ' entidad.
            If ObjInfo Is Nothing Then
                Throw New Exception("Sin datos en la entidad")
            End If

            ' ObjInfoDefault is the baseline each property is compared against. A value equal to
            ' what a fresh CLS_VisoresSATInfo holds adds no condition, and any other value adds
            ' one AND clause. Changing a default in the entity class therefore changes which
            ' inputs filter here.
            Dim ObjInfoDefault As New CLS_VisoresSATInfo

            ' NUM_DOC > 0 hides soft-deleted rows, which Delete and DeleteAll negate. Because this
            ' base condition is always present, every added filter can begin with AND.
            Dim StrWhere As String = String.Format("WHERE {0} > 0 ", "NUM_DOC")
            ' Id and Ejercicio filter only when greater than the default, so zero or negative
            ' values never narrow the search.
            If ObjInfo.Id > ObjInfoDefault.Id Then
                ' Id 57 gives WHERE NUM_DOC > 0 AND NUM_DOC = 57. A negative Id never reaches this
                ' clause, and the base condition would exclude such a row anyway, so soft-deleted
                ' rows cannot be fetched through this method.
                StrWhere += String.Format("AND {0} = {1} ", "NUM_DOC", ObjInfo.Id)
            End If
            ' VB's <> on strings treats Nothing and an empty string as equal. A text property
            ' switched between those two adds no filter, while any other difference from the
            ' default adds an exact-match condition.
            If ObjInfo.FacturaDireccion <> ObjInfoDefault.FacturaDireccion Then
                ' Text values go through ToSqlText, while numbers are formatted directly into the
                ' SQL text.
                StrWhere += String.Format("AND {0} = {1} ", "FACTURA_DIRECCION", ToSqlText(ObjInfo.FacturaDireccion))
            End If
            If ObjInfo.CFDITipo <> ObjInfoDefault.CFDITipo Then
                StrWhere += String.Format("AND {0} = {1} ", "CFDI_TIPO", ToSqlText(ObjInfo.CFDITipo))
            End If
            If ObjInfo.Regimen <> ObjInfoDefault.Regimen Then
                StrWhere += String.Format("AND {0} = {1} ", "REGIMEN", ToSqlText(ObjInfo.Regimen))
            End If
            If ObjInfo.MetodoDePago <> ObjInfoDefault.MetodoDePago Then
                StrWhere += String.Format("AND {0} = {1} ", "METODO_DE_PAGO", ToSqlText(ObjInfo.MetodoDePago))
            End If
            If ObjInfo.ConLeyendaFiscalPODEBI <> ObjInfoDefault.ConLeyendaFiscalPODEBI Then
                StrWhere += String.Format("AND {0} = {1} ", "CON_LEYENDA_FISCAL_PODEBI", ToSqlText(ObjInfo.ConLeyendaFiscalPODEBI))
            End If
            ' Ejercicio 2023 adds AND EJERCICIO = 2023. After DeleteByYear(2023) those rows hold
            ' -2023 and no longer match this filter, though a call with no filters still returns
            ' them.
            If ObjInfo.Ejercicio > ObjInfoDefault.Ejercicio Then
                StrWhere += String.Format("AND {0} = {1} ", "EJERCICIO", ObjInfo.Ejercicio)
            End If
            If ObjInfo.Periodo <> ObjInfoDefault.Periodo Then
                StrWhere += String.Format("AND {0} = {1} ", "PERIODO", ToSqlText(ObjInfo.Periodo))
            End If
            ' Nullable Equals counts two empty values as equal and a value against an empty one as
            ' different. A set total therefore filters whenever it differs from the default, zero
            ' and negatives included. For example, Canceladas 3 appends AND CANCELADAS = 3.
            If Not ObjInfo.Canceladas.Equals(ObjInfoDefault.Canceladas) Then
                StrWhere += String.Format("AND {0} = {1} ", "CANCELADAS", ObjInfo.Canceladas)
            End If
            If Not ObjInfo.Vigentes.Equals(ObjInfoDefault.Vigentes) Then
                StrWhere += String.Format("AND {0} = {1} ", "VIGENTES", ObjInfo.Vigentes)
            End If
            If Not ObjInfo.CFDITotal.Equals(ObjInfoDefault.CFDITotal) Then
                StrWhere += String.Format("AND {0} = {1} ", "CFDI_TOTAL", ObjInfo.CFDITotal)
            End If
            If Not ObjInfo.IngresosCobradosSinImpuestos.Equals(ObjInfoDefault.IngresosCobradosSinImpuestos) Then
                StrWhere += String.Format("AND {0} = {1} ", "INGRESOS_COBRADOS_SIN_IMPUESTOS", ObjInfo.IngresosCobradosSinImpuestos)
            End If
            If Not ObjInfo.ImportePagadoSinImpuesto.Equals(ObjInfoDefault.ImportePagadoSinImpuesto) Then
                StrWhere += String.Format("AND {0} = {1} ", "IMPORTE_PAGADO_SIN_IMPUESTOS", ObjInfo.ImportePagadoSinImpuesto)
            End If
            If Not ObjInfo.ImportePagado.Equals(ObjInfoDefault.ImportePagado) Then
                StrWhere += String.Format("AND {0} = {1} ", "IMPORTE_PAGADO", ObjInfo.ImportePagado)
            End If
            If Not ObjInfo.Subtotal.Equals(ObjInfoDefault.Subtotal) Then
                StrWhere += String.Format("AND {0} = {1} ", "SUBTOTAL", ObjInfo.Subtotal)
            End If
            If Not ObjInfo.Descuento.Equals(ObjInfoDefault.Descuento) Then
                StrWhere += String.Format("AND {0} = {1} ", "DESCUENTO", ObjInfo.Descuento)
            End If
            If Not ObjInfo.SubtotalNeto.Equals(ObjInfoDefault.SubtotalNeto) Then
                StrWhere += String.Format("AND {0} = {1} ", "SUBTOTAL_NETO", ObjInfo.SubtotalNeto)
            End If
            If Not ObjInfo.Total.Equals(ObjInfoDefault.Total) Then
                StrWhere += String.Format("AND {0} = {1} ", "TOTAL", ObjInfo.Total)
            End If
            If Not ObjInfo.RetenidoISR.Equals(ObjInfoDefault.RetenidoISR) Then
                StrWhere += String.Format("AND {0} = {1} ", "RET_ISR", ObjInfo.RetenidoISR)
            End If
            If Not ObjInfo.RetenidoIVA.Equals(ObjInfoDefault.RetenidoIVA) Then
                StrWhere += String.Format("AND {0} = {1} ", "RET_IVA", ObjInfo.RetenidoIVA)
            End If
            If Not ObjInfo.RetenidoIEPS.Equals(ObjInfoDefault.RetenidoIEPS) Then
                StrWhere += String.Format("AND {0} = {1} ", "RET_IEPS", ObjInfo.RetenidoIEPS)
            End If
            If Not ObjInfo.RetenidoTotal.Equals(ObjInfoDefault.RetenidoTotal) Then
                StrWhere += String.Format("AND {0} = {1} ", "RET_TOTAL", ObjInfo.RetenidoTotal)
            End If

            ' The formatted Double is compared with = in SQL with no tolerance, so only rows whose
            ' stored value equals it exactly come back.
            If Not ObjInfo.TrasladadoIVABasePODEBI.Equals(ObjInfoDefault.TrasladadoIVABasePODEBI) Then
                StrWhere += String.Format("AND {0} = {1} ", "TRAS_IVA_BASE_PODEBI", ObjInfo.TrasladadoIVABasePODEBI)
            End If

            If Not ObjInfo.TrasladadoIVABaseNoObjeto.Equals(ObjInfoDefault.TrasladadoIVABaseNoObjeto) Then
                StrWhere += String.Format("AND {0} = {1} ", "TRAS_IVA_BASE_NO_OBJETO", ObjInfo.TrasladadoIVABaseNoObjeto)
            End If

            If Not ObjInfo.TrasladadoIVABaseExento.Equals(ObjInfoDefault.TrasladadoIVABaseExento) Then
                StrWhere += String.Format("AND {0} = {1} ", "TRAS_IVA_BASE_EXENTO", ObjInfo.TrasladadoIVABaseExento)
            End If

            If Not ObjInfo.TrasladadoIVABase0.Equals(ObjInfoDefault.TrasladadoIVABase0) Then
                StrWhere += String.Format("AND {0} = {1} ", "TRAS_IVA_BASE_0", ObjInfo.TrasladadoIVABase0)
            End If

            If Not ObjInfo.TrasladadoIVABase8.Equals(ObjInfoDefault.TrasladadoIVABase8) Then
                StrWhere += String.Format("AND {0} = {1} ", "TRAS_IVA_BASE_8", ObjInfo.TrasladadoIVABase8)
            End If

            If Not ObjInfo.TrasladadoIVABase16.Equals(ObjInfoDefault.TrasladadoIVABase16) Then
                StrWhere += String.Format("AND {0} = {1} ", "TRAS_IVA_BASE_16", ObjInfo.TrasladadoIVABase16)
            End If

            If Not ObjInfo.TrasladadoIVAImpuesto8.Equals(ObjInfoDefault.TrasladadoIVAImpuesto8) Then
                StrWhere += String.Format("AND {0} = {1} ", "TRAS_IVA_IMPUESTO_8", ObjInfo.TrasladadoIVAImpuesto8)
            End If

            If Not ObjInfo.TrasladadoIVAImpuesto16.Equals(ObjInfoDefault.TrasladadoIVAImpuesto16) Then
                StrWhere += String.Format("AND {0} = {1} ", "TRAS_IVA_IMPUESTO_16", ObjInfo.TrasladadoIVAImpuesto16)
            End If

            If Not ObjInfo.TrasladadoIVA.Equals(ObjInfoDefault.TrasladadoIVA) Then
                StrWhere += String.Format("AND {0} = {1} ", "TRAS_IVA", ObjInfo.TrasladadoIVA)
            End If

            If Not ObjInfo.TrasladadoIEPSBase.Equals(ObjInfoDefault.TrasladadoIEPSBase) Then
                StrWhere += String.Format("AND {0} = {1} ", "TRAS_IEPS_BASE", ObjInfo.TrasladadoIEPSBase)
            End If

            If Not ObjInfo.TrasladadoIEPSImpuesto.Equals(ObjInfoDefault.TrasladadoIEPSImpuesto) Then
                StrWhere += String.Format("AND {0} = {1} ", "TRAS_IEPS_IMPUESTO", ObjInfo.TrasladadoIEPSImpuesto)
            End If

            If Not ObjInfo.TrasladadoTotal.Equals(ObjInfoDefault.TrasladadoTotal) Then
                StrWhere += String.Format("AND {0} = {1} ", "TRAS_TOTAL", ObjInfo.TrasladadoTotal)
            End If

            ' The SELECT list is assembled from fragments. Each fragment ends with a comma and a
            ' space, except the last one, which ends with a bare space so that FROM follows
            ' cleanly. Removing the final column means giving the new last fragment that bare
            ' ending.
            Dim StrQuery = ""
            StrQuery += String.Format("SELECT {0}, ", "NUM_DOC")
            StrQuery += String.Format("{0}, {1}, {2}, ", "FACTURA_DIRECCION", "CFDI_TIPO", "REGIMEN")
            StrQuery += String.Format("{0}, {1}, ", "METODO_DE_PAGO", "CON_LEYENDA_FISCAL_PODEBI")
            StrQuery += String.Format("{0}, {1}, ", "EJERCICIO", "PERIODO")
            StrQuery += String.Format("{0}, {1},  {2}, ", "CANCELADAS", "VIGENTES", "CFDI_TOTAL")
            StrQuery += String.Format("{0}, {1}, {2}, ", "INGRESOS_COBRADOS_SIN_IMPUESTOS", "IMPORTE_PAGADO_SIN_IMPUESTOS", "IMPORTE_PAGADO")
            StrQuery += String.Format("{0}, {1}, {2}, {3}, ", "SUBTOTAL", "DESCUENTO", "SUBTOTAL_NETO", "TOTAL")
            StrQuery += String.Format("{0}, {1}, {2}, {3}, ", "RET_ISR", "RET_IVA", "RET_IEPS", "RET_TOTAL")
            StrQuery += String.Format("{0}, {1}, {2}, ", "TRAS_IVA_BASE_PODEBI", "TRAS_IVA_BASE_NO_OBJETO", "TRAS_IVA_BASE_EXENTO")
            StrQuery += String.Format("{0}, {1}, {2}, ", "TRAS_IVA_BASE_0", "TRAS_IVA_BASE_8", "TRAS_IVA_BASE_16")
            StrQuery += String.Format("{0}, {1}, {2}, ", "TRAS_IVA_IMPUESTO_8", "TRAS_IVA_IMPUESTO_16", "TRAS_IVA")
            StrQuery += String.Format("{0}, {1}, {2} ", "TRAS_IEPS_BASE", "TRAS_IEPS_IMPUESTO", "TRAS_TOTAL")
            ' Column order here must match what GetEntityObject reads. All its columns except
            ' NUM_DOC are read without a presence check, so dropping one from this SELECT makes
            ' mapping throw.
            StrQuery += String.Format("FROM {0} {1}", BookName, StrWhere)
            ' Every value is already embedded in StrQuery, so the command runs with no parameters.
            DT = SqlHelper.ExecuteDatatable(StrQuery, Me.ConnectionString)
        Catch ex As Exception
            ' Every method rethrows a plain Exception whose message starts with class and method
            ' name. Nested calls stack the prefixes: a failure inside GetSimpleDatatableBy reached
            ' through FindBy reads "CLS_VisoresSATDAL.FindBy:
            ' CLS_VisoresSATDAL.GetSimpleDatatableBy: message". The original exception is not
            ' carried along.
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
        Return DT
    End Function

    ''' <summary>
    ''' A fresh default instance adds no filters, so this returns every row with NUM_DOC &gt; 0.
    ''' Me.GetType.Name yields the runtime type, so an instance of a derived class shows that class
    ''' name in the error prefix.
    ''' </summary>
    Public Function GetSimpleDatatable() As DataTable
        Try
            Return GetSimpleDatatableBy(New CLS_VisoresSATInfo)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    ''' <summary>
    ''' Text columns and EJERCICIO must be non-null. Casting DBNull to String throws, and the error
    ''' is rethrown with this method's prefix.
    ''' </summary>
    Public Function GetEntityObject(Row As DataRow) As CLS_VisoresSATInfo
        Dim ObjInfo As CLS_VisoresSATInfo
        Try
            ' ObjInfoDefault is the object being filled and returned here, not a comparison
            ' baseline as in GetSimpleDatatableBy. Its initializer reads the seven required
            ' columns first, so a cast or Integer.Parse failure there stops the mapping before any
            ' numeric column is touched. EJERCICIO goes through String and then Integer.Parse, so
            ' a stored 2023 becomes the text 2023 and then the integer 2023.
            If Row Is Nothing Then
                Throw New Exception("Sin datos en DataRow")
            End If
            'Crear Entidad
            Dim ObjInfoDefault As New CLS_VisoresSATInfo With {
                .FacturaDireccion = CType(Row("FACTURA_DIRECCION"), String),
                .CFDITipo = CType(Row("CFDI_TIPO"), String),
                .Regimen = CType(Row("REGIMEN"), String),
                .MetodoDePago = CType(Row("METODO_DE_PAGO"), String),
                .ConLeyendaFiscalPODEBI = CType(Row("CON_LEYENDA_FISCAL_PODEBI"), String),
                .Ejercicio = Integer.Parse(CType(Row("EJERCICIO"), String)),
                .Periodo = CType(Row("PERIODO"), String)
            }
            ' TempValue is reused for every column. Each property is assigned only after its own
            ' TryParse succeeds, so a null or unparsable value leaves that property at its
            ' default.
            Dim TempValue As Double
            ' NUM_DOC is optional. Rows from sources without that column still map, and Id keeps
            ' its default.
            If Row.Table.Columns.Contains("NUM_DOC") AndAlso Double.TryParse(CType(Row("NUM_DOC"), String), TempValue) Then
                ' A row passed in directly with a negative NUM_DOC, for example -57, maps to an Id
                ' of -57.
                ObjInfoDefault.Id = TempValue
            End If
            ' The DBNull test comes first and AndAlso stops there, so CType never sees DBNull for
            ' these columns. The value is turned into text and parsed back with Double.TryParse,
            ' both in the current culture, so a stored 1234.5 round-trips as 1234.5.
            If Not Row("CANCELADAS") Is DBNull.Value AndAlso Double.TryParse(CType(Row("CANCELADAS"), String), TempValue) Then
                ObjInfoDefault.Canceladas = TempValue
            End If
            If Not Row("VIGENTES") Is DBNull.Value AndAlso Double.TryParse(CType(Row("VIGENTES"), String), TempValue) Then
                ObjInfoDefault.Vigentes = TempValue
            End If
            If Not Row("CFDI_TOTAL") Is DBNull.Value AndAlso Double.TryParse(CType(Row("CFDI_TOTAL"), String), TempValue) Then
                ObjInfoDefault.CFDITotal = TempValue
            End If
            If Not Row("INGRESOS_COBRADOS_SIN_IMPUESTOS") Is DBNull.Value AndAlso Double.TryParse(CType(Row("INGRESOS_COBRADOS_SIN_IMPUESTOS"), String), TempValue) Then
                ObjInfoDefault.IngresosCobradosSinImpuestos = TempValue
            End If
            If Not Row("IMPORTE_PAGADO_SIN_IMPUESTOS") Is DBNull.Value AndAlso Double.TryParse(CType(Row("IMPORTE_PAGADO_SIN_IMPUESTOS"), String), TempValue) Then
                ObjInfoDefault.ImportePagadoSinImpuesto = TempValue
            End If
            If Not Row("IMPORTE_PAGADO") Is DBNull.Value AndAlso Double.TryParse(CType(Row("IMPORTE_PAGADO"), String), TempValue) Then
                ObjInfoDefault.ImportePagado = TempValue
            End If
            If Not Row("SUBTOTAL") Is DBNull.Value AndAlso Double.TryParse(CType(Row("SUBTOTAL"), String), TempValue) Then
                ObjInfoDefault.Subtotal = TempValue
            End If
            If Not Row("DESCUENTO") Is DBNull.Value AndAlso Double.TryParse(CType(Row("DESCUENTO"), String), TempValue) Then
                ObjInfoDefault.Descuento = TempValue
            End If
            If Not Row("SUBTOTAL_NETO") Is DBNull.Value AndAlso Double.TryParse(CType(Row("SUBTOTAL_NETO"), String), TempValue) Then
                ObjInfoDefault.SubtotalNeto = TempValue
            End If
            If Not Row("TOTAL") Is DBNull.Value AndAlso Double.TryParse(CType(Row("TOTAL"), String), TempValue) Then
                ObjInfoDefault.Total = TempValue
            End If
            If Not Row("RET_ISR") Is DBNull.Value AndAlso Double.TryParse(CType(Row("RET_ISR"), String), TempValue) Then
                ObjInfoDefault.RetenidoISR = TempValue
            End If
            If Not Row("RET_IVA") Is DBNull.Value AndAlso Double.TryParse(CType(Row("RET_IVA"), String), TempValue) Then
                ObjInfoDefault.RetenidoIVA = TempValue
            End If
            If Not Row("RET_IEPS") Is DBNull.Value AndAlso Double.TryParse(CType(Row("RET_IEPS"), String), TempValue) Then
                ObjInfoDefault.RetenidoIEPS = TempValue
            End If
            If Not Row("RET_TOTAL") Is DBNull.Value AndAlso Double.TryParse(CType(Row("RET_TOTAL"), String), TempValue) Then
                ObjInfoDefault.RetenidoTotal = TempValue
            End If

            If Not Row("TRAS_IVA_BASE_PODEBI") Is DBNull.Value AndAlso Double.TryParse(CType(Row("TRAS_IVA_BASE_PODEBI"), String), TempValue) Then
                ObjInfoDefault.TrasladadoIVABasePODEBI = TempValue
            End If

            If Not Row("TRAS_IVA_BASE_NO_OBJETO") Is DBNull.Value AndAlso Double.TryParse(CType(Row("TRAS_IVA_BASE_NO_OBJETO"), String), TempValue) Then
                ObjInfoDefault.TrasladadoIVABaseNoObjeto = TempValue
            End If

            If Not Row("TRAS_IVA_BASE_EXENTO") Is DBNull.Value AndAlso Double.TryParse(CType(Row("TRAS_IVA_BASE_EXENTO"), String), TempValue) Then
                ObjInfoDefault.TrasladadoIVABaseExento = TempValue
            End If

            If Not Row("TRAS_IVA_BASE_0") Is DBNull.Value AndAlso Double.TryParse(CType(Row("TRAS_IVA_BASE_0"), String), TempValue) Then
                ObjInfoDefault.TrasladadoIVABase0 = TempValue
            End If

            If Not Row("TRAS_IVA_BASE_8") Is DBNull.Value AndAlso Double.TryParse(CType(Row("TRAS_IVA_BASE_8"), String), TempValue) Then
                ObjInfoDefault.TrasladadoIVABase8 = TempValue
            End If

            If Not Row("TRAS_IVA_BASE_16") Is DBNull.Value AndAlso Double.TryParse(CType(Row("TRAS_IVA_BASE_16"), String), TempValue) Then
                ObjInfoDefault.TrasladadoIVABase16 = TempValue
            End If

            If Not Row("TRAS_IVA_IMPUESTO_8") Is DBNull.Value AndAlso Double.TryParse(CType(Row("TRAS_IVA_IMPUESTO_8"), String), TempValue) Then
                ObjInfoDefault.TrasladadoIVAImpuesto8 = TempValue
            End If

            If Not Row("TRAS_IVA_IMPUESTO_16") Is DBNull.Value AndAlso Double.TryParse(CType(Row("TRAS_IVA_IMPUESTO_16"), String), TempValue) Then
                ObjInfoDefault.TrasladadoIVAImpuesto16 = TempValue
            End If

            If Not Row("TRAS_IVA") Is DBNull.Value AndAlso Double.TryParse(CType(Row("TRAS_IVA"), String), TempValue) Then
                ObjInfoDefault.TrasladadoIVA = TempValue
            End If

            If Not Row("TRAS_IEPS_BASE") Is DBNull.Value AndAlso Double.TryParse(CType(Row("TRAS_IEPS_BASE"), String), TempValue) Then
                ObjInfoDefault.TrasladadoIEPSBase = TempValue
            End If

            If Not Row("TRAS_IEPS_IMPUESTO") Is DBNull.Value AndAlso Double.TryParse(CType(Row("TRAS_IEPS_IMPUESTO"), String), TempValue) Then
                ObjInfoDefault.TrasladadoIEPSImpuesto = TempValue
            End If

            If Not Row("TRAS_TOTAL") Is DBNull.Value AndAlso Double.TryParse(CType(Row("TRAS_TOTAL"), String), TempValue) Then
                ObjInfoDefault.TrasladadoTotal = TempValue
            End If

            ' The result is handed out only after all columns have been read. A failure partway
            ' through therefore never returns a half-filled object.
            ObjInfo = ObjInfoDefault
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try

        Return ObjInfo
    End Function
#End Region

#Region "BY ENTITY OBJECT"
    ''' <summary>
    ''' Returns an empty list, never Nothing, when no rows match.
    ''' </summary>
    Public Function FindBy(ObjInfo As CLS_VisoresSATInfo) _
    As List(Of Satelites.Guardata.Core.EntityObjects.CLS_VisoresSATInfo)
        Dim ListObjInfo As List(Of CLS_VisoresSATInfo)
        Try
            Dim DT As DataTable = GetSimpleDatatableBy(ObjInfo)
            Dim ListInfo1 As New List(Of CLS_VisoresSATInfo)
            ' A Nothing table and a table with zero rows both leave ListInfo1 empty.
            If (Not DT Is Nothing AndAlso DT.Rows.Count > 0) Then
                For Each Row1 As DataRow In DT.Rows
                    ' Rows are mapped in table order. If one row fails, the exception leaves the
                    ' loop and no partial list is returned.
                    ListInfo1.Add(GetEntityObject(Row1))
                Next
            End If
            ListObjInfo = ListInfo1
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
        Return ListObjInfo
    End Function

    ''' <summary>
    ''' A default instance adds no filters, so this returns every active row.
    ''' </summary>
    Public Function GetEntityObjects() _
    As List(Of CLS_VisoresSATInfo)
        Try
            ' Failures carry three prefixes: this method, then FindBy, then GetSimpleDatatableBy
            ' or GetEntityObject, depending on where the failure happened.
            Return FindBy(New CLS_VisoresSATInfo)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    Public Function Insert(ObjInfo As CLS_VisoresSATInfo) As Integer
        Try

            ' Only the fields from GetListValues go to InsertinBook, and its return value is
            ' passed through unchanged. A Nothing ObjInfo fails inside GetListValues and comes
            ' back with this method's prefix.
            Insert = InsertinBook(BookName, GetListValues(ObjInfo), Nothing)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    ''' <summary>
    ''' The row to update is chosen by ObjInfo.Id. The column values come from GetListValues.
    ''' </summary>
    Public Function Update(ObjInfo As CLS_VisoresSATInfo) As Integer
        Try
            Update = UpdateinBook(BookName, GetListValues(ObjInfo), Nothing, ObjInfo.Id)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function
#End Region

#Region "BORRADO"
    Public Function Delete(Id As Integer) As Integer
        Try
            ' Soft delete. NUM_DOC is negated, so a row with 57 becomes -57 and drops out of every
            ' NUM_DOC > 0 query in this class. Calling it again with 57 matches nothing and
            ' returns 0. Calling it with -57 flips the row back to 57.
            Dim StrSQL As String = String.Format("UPDATE {0} SET {1} = {1} * (-1) WHERE {1} = {2}", BookName, "NUM_DOC", Id)
            Delete = SqlHelper.ExecuteNonQuery(StrSQL, Me.ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    ''' <summary>
    ''' Negates EJERCICIO, not NUM_DOC, for rows of the given year.
    ''' </summary>
    Public Function DeleteByYear(Year As Integer) As Integer
        Try
            ' Rows of year 2023 become -2023 while their NUM_DOC stays positive. They still appear
            ' in reads with no filters, but no longer under an Ejercicio filter of 2023. Calling
            ' this with -2023 flips them back to 2023.
            Dim StrSQL As String = String.Format("UPDATE {0} SET {1} = {1} * (-1) WHERE {1} = {2}", BookName, "EJERCICIO", Year)
            DeleteByYear = SqlHelper.ExecuteNonQuery(StrSQL, Me.ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    Public Function DeleteAll() As Integer
        Try
            ' Only rows still positive are negated, so rows already soft-deleted are never flipped
            ' back to positive.
            Dim StrSQL As String = String.Format("UPDATE {0} SET {1} = {1} * (-1) WHERE {1} > 0", BookName, "NUM_DOC")
            DeleteAll = SqlHelper.ExecuteNonQuery(StrSQL, Me.ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    ''' <summary>
    ''' Hard delete of one row. A soft-deleted row is reached only by passing its negative NUM_DOC.
    ''' </summary>
    Public Function Destroy(Id As Integer) As Integer
        Try
            ' An Id that matches no row is not an error. The statement simply affects no rows.
            Dim StrSQL As String = String.Format("DELETE FROM {0} WHERE {1} = {2}", BookName, "NUM_DOC", Id)
            Destroy = SqlHelper.ExecuteNonQuery(StrSQL, Me.ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    ''' <summary>
    ''' Removes only active rows (NUM_DOC &gt; 0) of the given year. Soft-deleted rows of that year
    ''' stay in the table.
    ''' </summary>
    Public Function DestroyByYear(Year As Integer) As Integer
        Try
            ' After DeleteByYear(2023) the rows hold -2023, so DestroyByYear(2023) leaves them in
            ' place. DestroyByYear(-2023) reaches them only while their NUM_DOC is still positive.
            Dim StrSQL As String = String.Format("DELETE FROM {0} WHERE {1} = {2} AND {3} > 0", BookName, "EJERCICIO", Year, "NUM_DOC")
            DestroyByYear = SqlHelper.ExecuteNonQuery(StrSQL, Me.ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    ''' <summary>
    ''' TRUNCATE removes active and soft-deleted rows alike and touches only the header table, not
    ''' BookNameDet.
    ''' </summary>
    Public Function DestroyAll() As Integer
        Try
            ' TRUNCATE TABLE takes no WHERE clause, so NUM_DOC signs and years play no part. Every
            ' row of the table goes.
            Dim StrSQL As String = String.Format("TRUNCATE TABLE {0}", BookName)
            DestroyAll = SqlHelper.ExecuteNonQuery(StrSQL, Me.ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    ''' <summary>
    ''' Purges every summary row whose year was last cut on or before lastUpdate, plus the matching
    ''' control rows, in one SQL batch. The steps must run in this order: the keys are captured into
    ''' a temp table first, because the control rows they come from are deleted later in the same
    ''' batch.
    ''' </summary>
    Public Function DestroyBeforeLastUpdate(lastUpdate As Date) As Integer
        Try
            ' Only the date part is sent, and FECHA_CORTE is cast to DATE, so time of day is
            ' dropped on both sides. Every cut-off on the same calendar day as lastUpdate
            ' qualifies, whatever its hour.
            Dim StrFechaCorte As String = lastUpdate.ToString("yyyy-MM-dd")
            Dim StrSQL As New System.Text.StringBuilder
            ' The -- lines are SQL comments inside the batch. Each is written with AppendLine, so
            ' the line break ends the comment. Putting the next statement on the same line would
            ' turn it into comment text as well.
            StrSQL.AppendLine("--OBTENEMOS LOS REGISTROS A RESETEAR")
            ' The temp table holds the keys of every qualifying control row. VISOR_TIPO is kept
            ' for the filter further down. If nothing qualifies, the table is empty and the
            ' deletes below remove nothing.
            StrSQL.AppendLine(String.Format("SELECT FACTURA_DIRECCION, CFDI_TIPO, REGIMEN, VISOR_TIPO, EJERCICIO INTO #TMP_VDATA FROM VISORESSATDATA_ENC WHERE CAST(FECHA_CORTE AS DATE) <= '{0}'", StrFechaCorte))

            StrSQL.AppendLine("--EMITIDAS Y RECIBIDAS")
            ' Summary rows are matched on direction, CFDI type, regime and year, for every viewer
            ' type. NUM_DOC plays no part, so soft-deleted rows with those keys go too. A temp row
            ' with no matching summary deletes nothing.
            StrSQL.AppendLine("DELETE VIS FROM VISORESSAT_ENC VIS RIGHT JOIN #TMP_VDATA DAT ON DAT.FACTURA_DIRECCION = VIS.FACTURA_DIRECCION AND")
            ' The DELETE spans two AppendLine calls. The first piece ends with AND, so the line
            ' break falls inside the ON clause and the statement continues here.
            StrSQL.AppendLine("DAT.CFDI_TIPO = VIS.CFDI_TIPO AND DAT.REGIMEN = VIS.REGIMEN AND DAT.EJERCICIO = VIS.EJERCICIO")

            StrSQL.AppendLine("--EMITIDAS - INGRESO - TOTALIZADO")
            ' VISORINGRESOPORTALSAT rows are matched on EJERCICIO alone. They are removed only for
            ' temp rows whose VISOR_TIPO, CFDI_TIPO, FACTURA_DIRECCION and REGIMEN hold exactly
            ' the four literals below. One such temp row for 2023 removes every
            ' VISORINGRESOPORTALSAT row of 2023.
            StrSQL.AppendLine("DELETE VIS FROM VISORINGRESOPORTALSAT VIS RIGHT JOIN #TMP_VDATA DAT ON DAT.EJERCICIO = VIS.EJERCICIO")
            StrSQL.AppendLine("WHERE DAT.VISOR_TIPO = 'REGGENERAL' AND DAT.CFDI_TIPO = 'INGRESO' AND DAT.FACTURA_DIRECCION = 'EMITIDAS' AND DAT.REGIMEN = 'TODOS'")

            StrSQL.AppendLine("--ELIMINAMOS LOS REGISTROS CONTROL DE VARIANTES")
            ' Control rows go last, with the same cut-off filter as the temp table. Moving this
            ' above the temp-table SELECT would leave the deletes above with no keys.
            StrSQL.AppendLine(String.Format("DELETE FROM VISORESSATDATA_ENC WHERE CAST(FECHA_CORTE AS DATE) <= '{0}'", StrFechaCorte))

            StrSQL.AppendLine("--LIMPIEZA DE TEMPORAL")
            ' The temp table is dropped inside the same batch, after its last use. Any new
            ' statement that reads #TMP_VDATA must go before this drop.
            StrSQL.AppendLine("DROP TABLE #TMP_VDATA")

            ' The whole batch goes to the server in one ExecuteNonQuery call, and its result is
            ' returned unchanged.
            DestroyBeforeLastUpdate = SqlHelper.ExecuteNonQuery(StrSQL.ToString, Me.ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function
#End Region

#Region "LISTADO DE VISORES SAT VERSUS LVC"
    ''' <summary>
    ''' Runs the RPT_VISORES_SAT_VERSUS_SUMMARY report through its stored procedure. Equal start and
    ''' end years are allowed and mean a single year. A start year after the end year throws before
    ''' the report is looked up.
    ''' </summary>
    Public Function GetSimpleDatatableVersusVisoresSAT(ejercicioInicial As Integer, ejercicioFinal As Integer, origenSAT As CLS_VisoresSATInfo.OrigenSATEnum, tipoCFDISAT As CLS_VisoresSATInfo.CFDITipoEnum) As DataTable
        Dim DT As DataTable = Nothing
        Try
            ' Equal years pass. A range from 2024 to 2023 throws here, and the message reaches the
            ' caller with this method's prefix.
            If ejercicioInicial > ejercicioFinal Then
                Throw New Exception("El ejercicio inicial no puede ser mayor al ejercicio final...")
            End If

            ' The report layer receives this instance's ConnectionString before the report
            ' definition is looked up.
            Dim ObjBAL As New CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL With {.ConnectionString = Me.ConnectionString}
            Dim ObjInfo = ObjBAL.GetReport("RPT_VISORES_SAT_VERSUS_SUMMARY")
            ' A missing report definition throws, with the report name in the message.
            If ObjInfo Is Nothing Then
                Throw New Exception(String.Format("El reporte base '{0}' indicado no existe!", "RPT_VISORES_SAT_VERSUS_SUMMARY"))
            End If

            Dim Params As New Hashtable
            ' Years are sent as plain decimal text with no group separators, so 2023 goes as 2023.
            Params.Add("ANIO_INICIO", ejercicioInicial.ToString)
            Params.Add("ANIO_FINAL", ejercicioFinal.ToString)
            ' Enum parameters are sent as member names, not numbers. All parameters go as strings.
            Params.Add("ORIGEN", origenSAT.ToString)
            Params.Add("TIPO_CFDI", tipoCFDISAT.ToString)
            ' The table is returned as the stored procedure produced it. Mapping to entities
            ' happens only in GetEntityObjectsVersusVisoresSAT.
            DT = ObjBAL.GetReportTableFromStoredProcedure(ObjInfo, Params)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
        Return DT
    End Function

    ''' <summary>
    ''' Report rows are mapped with GetEntityObject, so the report must return the same text columns
    ''' and EJERCICIO, non-null, plus every numeric column read there.
    ''' </summary>
    Public Function GetEntityObjectsVersusVisoresSAT(ejercicioInicial As Integer, ejercicioFinal As Integer, origenSAT As CLS_VisoresSATInfo.OrigenSATEnum, tipoCFDISAT As CLS_VisoresSATInfo.CFDITipoEnum) As List(Of CLS_VisoresSATInfo)
        Dim ListObjInfo As List(Of CLS_VisoresSATInfo)
        Try
            ' Year-range errors and missing-report errors surface here with two prefixes, this
            ' method's and then the inner method's.
            Dim DT As DataTable = GetSimpleDatatableVersusVisoresSAT(ejercicioInicial, ejercicioFinal, origenSAT, tipoCFDISAT)
            Dim ListInfo1 As New List(Of CLS_VisoresSATInfo)
            ' A Nothing or empty report table yields an empty list rather than Nothing.
            If (Not DT Is Nothing AndAlso DT.Rows.Count > 0) Then
                For Each Row1 As DataRow In DT.Rows
                    ListInfo1.Add(GetEntityObject(Row1))
                Next
            End If
            ListObjInfo = ListInfo1
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
        Return ListObjInfo
    End Function
#End Region

    ''' <summary>
    ''' Same year-range rule as the versus report. Only the two year parameters are sent, and the
    ''' result is returned unmapped.
    ''' </summary>
    Public Function GetSimpleDatatableMonitorOfVisoresSAT(ejercicioInicial As Integer, ejercicioFinal As Integer) As DataTable
        Dim DT As DataTable = Nothing
        Try
            If ejercicioInicial > ejercicioFinal Then
                Throw New Exception("El ejercicio inicial no puede ser mayor al ejercicio final...")
            End If

            Dim ObjBAL As New CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL With {.ConnectionString = Me.ConnectionString}
            ' This method looks up a different report from the versus methods and sends no origin
            ' or CFDI-type parameter.
            Dim ObjInfo = ObjBAL.GetReport("RPT_VISORES_SAT_MONITOR_GLOBAL")
            If ObjInfo Is Nothing Then
                Throw New Exception(String.Format("El reporte base '{0}' indicado no existe!", "RPT_VISORES_SAT_MONITOR_GLOBAL"))
            End If

            Dim Params As New Hashtable
            Params.Add("ANIO_INICIO", ejercicioInicial.ToString)
            Params.Add("ANIO_FINAL", ejercicioFinal.ToString)
            DT = ObjBAL.GetReportTableFromStoredProcedure(ObjInfo, Params)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
        Return DT
    End Function

    ''' <summary>
    ''' Both bounds are inclusive, and soft-deleted years are excluded. If MinEjercicio is greater
    ''' than MaxEjercicio the result is an empty table.
    ''' </summary>
    Public Function GetEjercicios(MinEjercicio As Integer, MaxEjercicio As Integer) As DataTable
        Try
            ' MinEjercicio 2020 and MaxEjercicio 2022 give NUMEROANIO >= 2020 AND NUMEROANIO <=
            ' 2022, which is three rows when each year appears once. The column comes back under
            ' the alias EJERCICIO.
            Dim StrSQL As String = String.Format("SELECT NUMEROANIO [EJERCICIO] FROM ANIOS WHERE NUM_DOC > 0 AND NUMEROANIO >= {0} AND NUMEROANIO <= {1}", MinEjercicio, MaxEjercicio)
            GetEjercicios = SqlHelper.ExecuteDatatable(StrSQL, Me.ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function

#Region "Ultima actualizacion"
    ''' <summary>
    ''' Always writes Date.MinValue, even when a date is already stored, so calling this resets the
    ''' last update.
    ''' </summary>
    Public Function CreateVarEnvLastUpdate() As Integer
        Try
            ' CLS_ProjectVariableBAL is created without this instance's ConnectionString, as in
            ' each project-variable method below.
            Dim ObjBAL As New CLS_ProjectVariableBAL
            Dim ObjInfo As CLS_ProjectVariableInfo
            ' The lookup uses program Common, section Common and name LAST_UPDATE_VISORES. The
            ' object passed to Save carries the same program, section and name, with ClaveValue
            ' set to the same name.
            ObjInfo = ObjBAL.GetProjectVariable("Common", "Common", "LAST_UPDATE_VISORES")
            ' When no variable is found, Id stays 0 and Save receives a new object with Id 0.
            Dim Id As Integer = 0
            If Not ObjInfo Is Nothing Then
                Id = ObjInfo.Id
            End If
            ' A negative Id marks a soft-deleted variable, so -12 becomes 12 and Save targets the
            ' same record again. Id stays 0 when no variable exists.
            If Id <= -1 Then
                Id *= -1
            End If
            Dim FechaStart As Date = Date.MinValue

            Dim NewObjInfo As New CLS_ProjectVariableInfo With {
                .Id = Id,
                .ProgramName = "Common",
                .SectionName = "Common",
                .ClaveValue = "LAST_UPDATE_VISORES",
                .VariableName = "LAST_UPDATE_VISORES",
                .ValueType = "FECHA",
                .VariableType = "FECHA",
                .FechaValue = FechaStart
            }
            CreateVarEnvLastUpdate = ObjBAL.Save(NewObjInfo)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    ''' <summary>
    ''' Returns Date.MinValue both when the variable is missing and right after
    ''' CreateVarEnvLastUpdate. Callers cannot tell the two apart.
    ''' </summary>
    Public Function GetVarEnvLastUpdate() As Date
        Try
            Dim ObjBAL As New CLS_ProjectVariableBAL
            Dim ObjInfo As CLS_ProjectVariableInfo = ObjBAL.GetProjectVariable("Common", "Common", "LAST_UPDATE_VISORES")
            If Not ObjInfo Is Nothing Then
                ' The stored date is returned as it is, time included. When this value is passed
                ' to DestroyBeforeLastUpdate, only its date part counts there.
                Return ObjInfo.FechaValue
            End If
            Return Date.MinValue
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    ''' <summary>
    ''' Uses the same lookup and Id handling as CreateVarEnvLastUpdate, but writes the caller's date
    ''' instead of Date.MinValue.
    ''' </summary>
    Public Function SetVarEnvLastUpdate(LastUpdate As Date) As Integer
        Try
            Dim ObjBAL As New CLS_ProjectVariableBAL
            Dim ObjInfo As CLS_ProjectVariableInfo
            ObjInfo = ObjBAL.GetProjectVariable("Common", "Common", "LAST_UPDATE_VISORES")
            Dim Id As Integer = 0
            If Not ObjInfo Is Nothing Then
                Id = ObjInfo.Id
            End If
            If Id <= -1 Then
                Id *= -1
            End If
            Dim NewObjInfo As New CLS_ProjectVariableInfo With {
                .Id = Id,
                .ProgramName = "Common",
                .SectionName = "Common",
                .ClaveValue = "LAST_UPDATE_VISORES",
                .VariableName = "LAST_UPDATE_VISORES",
                .ValueType = "FECHA",
                .VariableType = "FECHA",
                .FechaValue = LastUpdate
            }
            SetVarEnvLastUpdate = ObjBAL.Save(NewObjInfo)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function
#End Region


#Region "Decimales"
    ''' <summary>
    ''' Keeps a stored value if one exists and writes 2 only when none does, so repeated calls do
    ''' not overwrite a configured limit.
    ''' </summary>
    Public Function CreateVarEnvLimitDecimals() As Integer
        Try
            Dim ObjBAL As New CLS_ProjectVariableBAL
            Dim ObjInfo As CLS_ProjectVariableInfo
            ObjInfo = ObjBAL.GetProjectVariable("Common", "Common", "LIMIT_DECIMALS_VISORES")
            Dim Id, Decimals As Integer
            Id = 0
            ' 2 is only the fallback. When a variable exists, its stored number replaces it, zero
            ' included.
            Decimals = 2
            If Not ObjInfo Is Nothing Then
                Id = ObjInfo.Id
                ' If NumeroValue holds a fraction, the conversion to Integer rounds it the way
                ' CInt does, with halves going to the even neighbour: 2.5 becomes 2 and 3.5
                ' becomes 4.
                Decimals = ObjInfo.NumeroValue
            End If
            If Id <= -1 Then
                Id *= -1
            End If
            Dim NewObjInfo As New CLS_ProjectVariableInfo With {
                .Id = Id,
                .ProgramName = "Common",
                .SectionName = "Common",
                .ClaveValue = "LIMIT_DECIMALS_VISORES",
                .VariableName = "LIMIT_DECIMALS_VISORES",
                .ValueType = "NUMERO",
                .VariableType = "NUMERO",
                .NumeroValue = Decimals
            }
            ' Save always runs. With a stored value, this rewrites the same record with the same
            ' number, and a record with a negative Id is saved back with the positive Id.
            CreateVarEnvLimitDecimals = ObjBAL.Save(NewObjInfo)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    ''' <summary>
    ''' Nothing means the variable has never been stored. Callers have to supply their own default
    ''' in that case.
    ''' </summary>
    Public Function GetVarEnvLimitDecimals() As Integer?
        Try
            Dim ObjBAL As New CLS_ProjectVariableBAL
            Dim ObjInfo As CLS_ProjectVariableInfo = ObjBAL.GetProjectVariable("Common", "Common", "LIMIT_DECIMALS_VISORES")
            If Not ObjInfo Is Nothing Then
                ' CInt rounds a fractional NumeroValue to the nearest integer, with halves going
                ' to even.
                Return CInt(ObjInfo.NumeroValue)
            End If
            ' In a function returning Integer?, Return Nothing yields an empty nullable, not zero.
            ' HasValue therefore tells a missing variable apart from a stored 0.
            Return Nothing
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    ''' <summary>
    ''' Any integer is stored, negative values included. No range is checked.
    ''' </summary>
    Public Function SetVarEnvLimitDecimals(Decimals As Integer) As Integer
        Try
            Dim ObjBAL As New CLS_ProjectVariableBAL
            Dim ObjInfo As CLS_ProjectVariableInfo
            ObjInfo = ObjBAL.GetProjectVariable("Common", "Common", "LIMIT_DECIMALS_VISORES")
            Dim Id As Integer = 0
            If Not ObjInfo Is Nothing Then
                Id = ObjInfo.Id
            End If
            If Id <= -1 Then
                Id *= -1
            End If
            Dim NewObjInfo As New CLS_ProjectVariableInfo With {
                .Id = Id,
                .ProgramName = "Common",
                .SectionName = "Common",
                .ClaveValue = "LIMIT_DECIMALS_VISORES",
                .VariableName = "LIMIT_DECIMALS_VISORES",
                .ValueType = "NUMERO",
                .VariableType = "NUMERO",
                .NumeroValue = Decimals
            }
            SetVarEnvLimitDecimals = ObjBAL.Save(NewObjInfo)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function
#End Region

#Region "STYLE OF ROUND"
    ''' <summary>
    ''' Keeps the stored style if one exists. Otherwise it stores the Down member name of
    ''' RoundSATEnum.
    ''' </summary>
    Public Function CreateVarEnvStyleOfRound() As Integer
        Try
            Dim ObjBAL As New CLS_ProjectVariableBAL
            Dim ObjInfo As CLS_ProjectVariableInfo
            ObjInfo = ObjBAL.GetProjectVariable("Common", "Common", "STYLE_ROUND_VISORES")
            Dim Id As Integer = 0
            ' The Down member name is the text default. Any stored text replaces it, even text
            ' that names no RoundSATEnum member.
            Dim StyleRound As String = CLS_VisoresSATInfo.RoundSATEnum.Down.ToString
            If Not ObjInfo Is Nothing Then
                Id = ObjInfo.Id
                StyleRound = ObjInfo.TextoValue
            End If
            If Id <= -1 Then
                Id *= -1
            End If
            Dim NewObjInfo As New CLS_ProjectVariableInfo With {
                .Id = Id,
                .ProgramName = "Common",
                .SectionName = "Common",
                .ClaveValue = "STYLE_ROUND_VISORES",
                .VariableName = "STYLE_ROUND_VISORES",
                .ValueType = "TEXTO",
                .VariableType = "TEXTO",
                .TextoValue = StyleRound
            }
            CreateVarEnvStyleOfRound = ObjBAL.Save(NewObjInfo)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    ''' <summary>
    ''' Returns the raw stored text, which Set writes as an enum member name, or Nothing when the
    ''' variable is missing. It is not parsed back into the enum.
    ''' </summary>
    Public Function GetVarEnvStyleOfRound() As String
        Try
            Dim ObjBAL As New CLS_ProjectVariableBAL
            Dim ObjInfo As CLS_ProjectVariableInfo = ObjBAL.GetProjectVariable("Common", "Common", "STYLE_ROUND_VISORES")

            If Not ObjInfo Is Nothing Then
                Return ObjInfo.TextoValue
            End If

            Return Nothing
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    ''' <summary>
    ''' Stores the enum member name, not its numeric value, so renaming a member changes what is
    ''' stored.
    ''' </summary>
    Public Function SetVarEnvStyleOfRound(StyleRound As CLS_VisoresSATInfo.RoundSATEnum) As Integer
        Try
            Dim ObjBAL As New CLS_ProjectVariableBAL
            Dim ObjInfo As CLS_ProjectVariableInfo
            ObjInfo = ObjBAL.GetProjectVariable("Common", "Common", "STYLE_ROUND_VISORES")
            Dim Id As Integer = 0
            If Not ObjInfo Is Nothing Then
                Id = ObjInfo.Id
            End If
            If Id <= -1 Then
                Id *= -1
            End If
            Dim NewObjInfo As New CLS_ProjectVariableInfo With {
                .Id = Id,
                .ProgramName = "Common",
                .SectionName = "Common",
                .ClaveValue = "STYLE_ROUND_VISORES",
                .VariableName = "STYLE_ROUND_VISORES",
                .ValueType = "TEXTO",
                .VariableType = "TEXTO",
                .TextoValue = StyleRound.ToString
            }
            SetVarEnvStyleOfRound = ObjBAL.Save(NewObjInfo)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function
#End Region

#Region "TYPE RFC REGIMEN GENERATION"
    ''' <summary>
    ''' The Create, Get and Set methods for this variable carry different names, but all three use
    ''' the key TYPE_CLIENT_REGIMEN_GENERATION. As with the other Create methods, stored text is
    ''' kept and the enum default is used only when none exists.
    ''' </summary>
    Public Function CreateVarEnvTyperRFCRegimenesGeneration() As Integer
        Try
            Dim ObjBAL As New CLS_ProjectVariableBAL
            Dim ObjInfo As CLS_ProjectVariableInfo
            ObjInfo = ObjBAL.GetProjectVariable("Common", "Common", "TYPE_CLIENT_REGIMEN_GENERATION")
            Dim Id As Integer = 0
            ' Default generation type, written only when no stored value was found.
            Dim TypeClientRegimenGeneration As String = CLS_VisoresSATInfo.TypeClientRegimenGenerationEnum.Autogenerate.ToString
            If Not ObjInfo Is Nothing Then
                Id = ObjInfo.Id
                TypeClientRegimenGeneration = ObjInfo.TextoValue
            End If
            If Id <= -1 Then
                Id *= -1
            End If
            Dim NewObjInfo As New CLS_ProjectVariableInfo With {
                .Id = Id,
                .ProgramName = "Common",
                .SectionName = "Common",
                .ClaveValue = "TYPE_CLIENT_REGIMEN_GENERATION",
                .VariableName = "TYPE_CLIENT_REGIMEN_GENERATION",
                .ValueType = "TEXTO",
                .VariableType = "TEXTO",
                .TextoValue = TypeClientRegimenGeneration
            }
            CreateVarEnvTyperRFCRegimenesGeneration = ObjBAL.Save(NewObjInfo)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    ''' <summary>
    ''' Returns the raw stored text, or Nothing when the variable is missing. The text is not parsed
    ''' into TypeClientRegimenGenerationEnum.
    ''' </summary>
    Public Function GetVarEnvTypeClientRegimenesGeneration() As String
        Try
            Dim ObjBAL As New CLS_ProjectVariableBAL
            Dim ObjInfo As CLS_ProjectVariableInfo = ObjBAL.GetProjectVariable("Common", "Common", "TYPE_CLIENT_REGIMEN_GENERATION")

            If Not ObjInfo Is Nothing Then
                Return ObjInfo.TextoValue
            End If

            Return Nothing
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    ''' <summary>
    ''' Stores the enum member name as text under TYPE_CLIENT_REGIMEN_GENERATION.
    ''' </summary>
    Public Function SetVarEnvTypeClientRegimenesGeneration(TypeGeneration As CLS_VisoresSATInfo.TypeClientRegimenGenerationEnum) As Integer
        Try
            Dim ObjBAL As New CLS_ProjectVariableBAL
            Dim ObjInfo As CLS_ProjectVariableInfo
            ObjInfo = ObjBAL.GetProjectVariable("Common", "Common", "TYPE_CLIENT_REGIMEN_GENERATION")
            Dim Id As Integer = 0
            If Not ObjInfo Is Nothing Then
                Id = ObjInfo.Id
            End If
            If Id <= -1 Then
                Id *= -1
            End If
            Dim NewObjInfo As New CLS_ProjectVariableInfo With {
                .Id = Id,
                .ProgramName = "Common",
                .SectionName = "Common",
                .ClaveValue = "TYPE_CLIENT_REGIMEN_GENERATION",
                .VariableName = "TYPE_CLIENT_REGIMEN_GENERATION",
                .ValueType = "TEXTO",
                .VariableType = "TEXTO",
                .TextoValue = TypeGeneration.ToString
            }
            SetVarEnvTypeClientRegimenesGeneration = ObjBAL.Save(NewObjInfo)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function
#End Region

#Region "YEAR INIT GENERATION"
    ''' <summary>
    ''' Keeps a stored year if one exists. Otherwise it stores 2022 as the start year.
    ''' </summary>
    Public Function CreateVarEnvYearInitGeneration() As Integer
        Try
            Dim ObjBAL As New CLS_ProjectVariableBAL
            Dim ObjInfo As CLS_ProjectVariableInfo
            ObjInfo = ObjBAL.GetProjectVariable("Common", "Common", "YEAR_INIT_GENERATION")
            Dim Id, Year As Integer
            Id = 0
            Year = 2022
            If Not ObjInfo Is Nothing Then
                Id = ObjInfo.Id
                ' Uses the same Integer conversion as the decimals variable: a fractional
                ' NumeroValue is rounded, with halves going to even.
                Year = ObjInfo.NumeroValue
            End If
            If Id <= -1 Then
                Id *= -1
            End If
            Dim NewObjInfo As New CLS_ProjectVariableInfo With {
                .Id = Id,
                .ProgramName = "Common",
                .SectionName = "Common",
                .ClaveValue = "YEAR_INIT_GENERATION",
                .VariableName = "YEAR_INIT_GENERATION",
                .ValueType = "NUMERO",
                .VariableType = "NUMERO",
                .NumeroValue = Year
            }
            CreateVarEnvYearInitGeneration = ObjBAL.Save(NewObjInfo)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    Public Function GetVarEnvYearInitGeneration() As Integer?
        Try
            Dim ObjBAL As New CLS_ProjectVariableBAL
            Dim ObjInfo As CLS_ProjectVariableInfo = ObjBAL.GetProjectVariable("Common", "Common", "YEAR_INIT_GENERATION")
            If Not ObjInfo Is Nothing Then
                ' Nothing, not 0, marks a missing start year, so callers can apply their own
                ' fallback.
                Return CInt(ObjInfo.NumeroValue)
            End If
            Return Nothing
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    ''' <summary>
    ''' The year is written unchecked, so 0 or a negative number is stored as given.
    ''' </summary>
    Public Function SetVarEnvYearInitGeneration(Year As Integer) As Integer
        Try
            Dim ObjBAL As New CLS_ProjectVariableBAL
            Dim ObjInfo As CLS_ProjectVariableInfo
            ObjInfo = ObjBAL.GetProjectVariable("Common", "Common", "YEAR_INIT_GENERATION")
            Dim Id As Integer = 0
            If Not ObjInfo Is Nothing Then
                Id = ObjInfo.Id
            End If
            If Id <= -1 Then
                Id *= -1
            End If
            Dim NewObjInfo As New CLS_ProjectVariableInfo With {
                .Id = Id,
                .ProgramName = "Common",
                .SectionName = "Common",
                .ClaveValue = "YEAR_INIT_GENERATION",
                .VariableName = "YEAR_INIT_GENERATION",
                .ValueType = "NUMERO",
                .VariableType = "NUMERO",
                .NumeroValue = Year
            }
            SetVarEnvYearInitGeneration = ObjBAL.Save(NewObjInfo)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function
#End Region

#Region "MODULE GENERATION"
    ''' <summary>
    ''' Keeps the stored module name if one exists. Otherwise it writes the literal default on the
    ''' next line.
    ''' </summary>
    Public Function CreateVarEnvModuleGeneration() As Integer
        Try
            Dim ObjBAL As New CLS_ProjectVariableBAL
            Dim ObjInfo As CLS_ProjectVariableInfo
            ObjInfo = ObjBAL.GetProjectVariable("Common", "Common", "MODULE_GENERATION")
            Dim Id As Integer = 0
            Dim ModuleName As String = "AUDITANET"
            If Not ObjInfo Is Nothing Then
                Id = ObjInfo.Id
                ' A stored module name, even an empty one, replaces the default and is written
                ' back unchanged.
                ModuleName = ObjInfo.TextoValue
            End If
            If Id <= -1 Then
                Id *= -1
            End If
            Dim NewObjInfo As New CLS_ProjectVariableInfo With {
                .Id = Id,
                .ProgramName = "Common",
                .SectionName = "Common",
                .ClaveValue = "MODULE_GENERATION",
                .VariableName = "MODULE_GENERATION",
                .ValueType = "TEXTO",
                .VariableType = "TEXTO",
                .TextoValue = ModuleName
            }
            CreateVarEnvModuleGeneration = ObjBAL.Save(NewObjInfo)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    Public Function GetVarEnvModuleGeneration() As String
        Try
            Dim ObjBAL As New CLS_ProjectVariableBAL
            Dim ObjInfo As CLS_ProjectVariableInfo = ObjBAL.GetProjectVariable("Common", "Common", "MODULE_GENERATION")

            If Not ObjInfo Is Nothing Then
                ' Returns the stored text as it is, or Nothing when no variable is found. It does
                ' not fall back to the default that CreateVarEnvModuleGeneration writes.
                Return ObjInfo.TextoValue
            End If

            Return Nothing
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    ''' <summary>
    ''' The text is saved exactly as given, with no check that the module name is known.
    ''' </summary>
    Public Function SetVarEnvModuleGeneration(ModuleName As String) As Integer
        Try
            Dim ObjBAL As New CLS_ProjectVariableBAL
            Dim ObjInfo As CLS_ProjectVariableInfo
            ObjInfo = ObjBAL.GetProjectVariable("Common", "Common", "MODULE_GENERATION")
            Dim Id As Integer = 0
            If Not ObjInfo Is Nothing Then
                Id = ObjInfo.Id
            End If
            If Id <= -1 Then
                Id *= -1
            End If
            Dim NewObjInfo As New CLS_ProjectVariableInfo With {
                .Id = Id,
                .ProgramName = "Common",
                .SectionName = "Common",
                .ClaveValue = "MODULE_GENERATION",
                .VariableName = "MODULE_GENERATION",
                .ValueType = "TEXTO",
                .VariableType = "TEXTO",
                .TextoValue = ModuleName
            }
            SetVarEnvModuleGeneration = ObjBAL.Save(NewObjInfo)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function
#End Region

End Class
End Namespace
