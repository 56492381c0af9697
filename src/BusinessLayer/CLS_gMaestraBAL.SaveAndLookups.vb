' Forwards the gMaestra record's lookups, deletes and schema calls to the DAL objects
' m_gMaestraDAL and gMaestraDAL, and most wrappers turn any failure into a new plain Exception.
' The two Save overloads update when the record's ID is positive and insert otherwise. For a new
' row, Save looks for a PDF beside the given file, stores it as an attachment and writes its id
' back through a second Update. CambiarTipoFecha recomputes the Spanish month name and the year
' from either the stamping date or the invoicing date. The report section registers three SQL
' report definitions, and their filter names (@ANIO, @MES, @CANCELADOS, @ORIGEN, @INICIALES) match
' the parameters the GetResumen methods pass to their stored procedures.
Imports System.IO
Imports System.Xml
Imports MinetraCore.DataAccessLayer
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.Minetra.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.CLS_gMaestraDAL
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.eFacturas.Core.BusinessLayer

Namespace BusinessLayer

    Partial Public Class CLS_gMaestraBAL


#Region "   [GUARDATA]"

        ''' <summary>
        ''' Returns the DAL's list as it is; any failure comes back out of the Catch below.
        ''' </summary>
        Public Overridable Overloads Function GetEntityObjects() As List(Of CLS_gMaestraInfo)
            Try
                Return m_gMaestraDAL.GetEntityObjects()
            Catch ex As Exception
                ' Only the message is carried over: the original exception type, stack trace and
                ' inner exception are not passed on, so callers can only catch System.Exception.
                ' The other wrappers here that use this pattern behave the same way.
                Throw New Exception(ex.Message)
            End Try
        End Function

        ''' <summary>Obtiene entityObject por UUID </summary>
        Public Function GetEntityObjectsByUUID(ByVal UUID As String) As CLS_gMaestraInfo
            Try
                ' Calls the DAL overload that takes no connection or transaction argument, unlike
                ' the overloads below.
                Return m_gMaestraDAL.GetEntityObjectsByUUID(UUID)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Function

        ''' <summary>Obtiene entityObject por UUID </summary>
        Public Function GetEntityObjectByUUID(ByVal UUID As String, ByVal conn As String) As CLS_gMaestraInfo
            Try
                ' This singular-named method calls the same DAL overload with the same arguments
                ' as GetEntityObjectsByUUID(UUID, conn) below, so both return the same result for
                ' the same input.
                Return m_gMaestraDAL.GetEntityObjectsByUUID(UUID, conn)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Function

        ''' <summary>Obtiene entityObject por UUID </summary>
        Public Function GetEntityObjectsByUUID(ByVal UUID As String, ByVal conn As String) As CLS_gMaestraInfo
            Try
                Return m_gMaestraDAL.GetEntityObjectsByUUID(UUID, conn)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Function

        Public Function GetEntityObjectsByUUID(ByVal UUID As String, ByVal Transaction As CLS_SqlCommandWithTransaction) As CLS_gMaestraInfo
            ' There is no Try block here, so DAL exceptions reach the caller with their original
            ' type; the lookup is handed the caller's CLS_SqlCommandWithTransaction.
            Return m_gMaestraDAL.GetEntityObjectsByUUID(UUID, Transaction)
        End Function

        ''' <summary>
        ''' The default Origen is a plain comma-separated list without quotes, while GetRangofechas
        ''' and GetResumenMensual default to single-quoted names; either string is passed on
        ''' unchanged.
        ''' </summary>
        Public Function GetEntityObjectsbyMesAño_MISATIX(ByVal Mes As String, ByVal Anio As Integer, ByVal IncludeXML As Boolean, ByVal FieldName As CLS_gMaestraInfo.FieldNames, Optional Origen As String = "Clientes,Proveedores,Recibos de Nómina") As List(Of CLS_gMaestraInfo)
            Try
                Return gMaestraDAL.GetEntityObjectsbyMesAño_MISATIX(Mes, Anio, IncludeXML, FieldName, Origen)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Function

        'Modificacion 20/Jul/2015--------------------------------------------------------------------------------
        ''' <summary>
        ''' Obtiene un entity object
        ''' </summary>
        Public Function GetEntityObjectsByUUID(ByVal UUID As String, ByVal FieldName As CLS_gMaestraInfo.FieldNames) As CLS_gMaestraInfo
            Try
                Return gMaestraDAL.GetEntityObjectsByUUID(UUID, FieldName)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Function

        'Modificacion 20/Jul/2015--------------------------------------------------------------------------------

        Public Function GetComprobanteId(ByVal UUID As String) As Integer
            Try
                ' ExistComprobante treats any id returned here above 0 as an existing record.
                Return gMaestraDAL.GetComprobanteId(UUID)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Function

        Public Function GetComprobanteStatus(ByVal UUID As String) As Boolean
            Try
                ' StatusComprobante returns this value unchanged.
                Return gMaestraDAL.GetComprobanteStatus(UUID)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Function

        Public Overridable Function GetEntityObjectsNoContablilizadas() As List(Of CLS_gMaestraInfo)
            ' There is no Try block, so DAL errors propagate with their original type.
            Return m_gMaestraDAL.GetEntityObjectsNoContablilizadas
        End Function

        'Modificacion 20/Jul/2015--------------------------------------------------------------------------------
        ''' <summary>
        ''' Obtiene un entity object por mes y año
        ''' </summary>
        Public Function GetEntityObjectsbyMesAñoDt(ByVal Mes As String, ByVal Anio As Integer) As DataTable
            Try
                Return m_gMaestraDAL.GetEntityObjectsbyMesAñoDt(Mes, Anio)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Function

        Public Function GetEntityObjectsbyMesAñoDt(ByVal Mes As String, ByVal Anio As Integer, ByVal FieldName As CLS_gMaestraInfo.FieldNames) As DataTable
            Try
                ' This overload goes through gMaestraDAL rather than m_gMaestraDAL and adds the
                ' FieldName argument.
                Return gMaestraDAL.GetEntityObjectsbyMesAñoDt(Mes, Anio, FieldName)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Function

        'Modificacion 20/Jul/2015--------------------------------------------------------------------------------

        ''' <summary>
        ''' Determina si existe un UUID en gMaestra
        ''' </summary>
        Public Overridable Function ExistComprobante(ByVal UUID As String) As Boolean
            Try
                ' Example: an id of 0 or any negative value gives False, and 15 gives True. Errors
                ' from GetComprobanteId are wrapped twice, once there and once here, and the
                ' message text passes through both.
                Return GetComprobanteId(UUID) > 0
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Devuelve true or false, dependiendo del status del comprobante
        ''' </summary>
        Public Overridable Function StatusComprobante(ByVal UUID As String) As Boolean
            Try
                Return GetComprobanteStatus(UUID)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Connection-string variant. With no transaction, Update and Insert run on conn. With a
        ''' transaction, they run on Transaction and conn is not used for them. A Nothing
        ''' gMaestraInfo returns 0, because Exit Function leaves the Integer result at its default.
        ''' </summary>
        Public Overridable Function Save(ByVal gMaestraInfo As CLS_gMaestraInfo, ByVal FullFileNAme As String, ByVal Transaction As CLS_SqlCommandWithTransaction, conn As String) As Integer
            If gMaestraInfo Is Nothing Then Exit Function

            'Modificacion 20/Jul/2015--------------------------------------------------------------------------------

            If (gMaestraInfo.ID > 0) Then
                'El id a diferencia de otros satelites debe ser el identificador de gMaestra
                If Transaction Is Nothing Then
                    m_gMaestraDAL.Update(gMaestraInfo, conn)
                Else
                    m_gMaestraDAL.Update(gMaestraInfo, Transaction)
                End If

                ' Existing rows return here, so the PDF attachment step below runs only for rows
                ' that were just inserted.
                Return gMaestraInfo.ID
            End If

            ' id starts at 0 and is what the method returns for the insert path.
            Dim id As Integer = 0

            If Transaction Is Nothing Then
                id = m_gMaestraDAL.Insert(gMaestraInfo, conn)
            Else
                ' In this branch the Insert return value is not used. id is read back from
                ' gMaestraInfo.ID, so the result depends on the insert setting that property; if
                ' it does not, ID still holds the value of 0 or below that led to this branch.
                m_gMaestraDAL.Insert(gMaestraInfo, Transaction)
                id = gMaestraInfo.ID
            End If

            ' Stores the key on the object, so the final Update and the caller both see it.
            gMaestraInfo.ID = id

            'Aqui se realizara el loggin de archivos si se anexa XML 
            If Not String.IsNullOrEmpty(FullFileNAme) AndAlso (id > 0 Or Not Transaction Is Nothing) Then
                'Si no existe el archivo pdf entonces no lo guardamos
                If Not File.Exists(Path.ChangeExtension(FullFileNAme, ".pdf")) Then
                    'No estaban enviando un pdf y se entro en pánico en este punto
                Else
                    ' This block is reached when FullFileNAme is non-empty and either the insert
                    ' gave an id above 0 or a transaction is present. With a transaction it runs
                    ' even when id is 0, and IdSec is then 0. The attachment is written through
                    ' its own CLS_FileAttach on CONFIG.SystemConnectionString, not through conn or
                    ' Transaction.
                    Dim bookData As New CLS_FileAttach() With {.ConnectionString = CONFIG.SystemConnectionString}
                    Dim bookInfo As New CLS_FileAttachInfo()

                    bookInfo.AttachDate = Now.Date
                    ' IdSec holds the gMaestra id and ProgramSec the fixed tag "GuardataPDF", so
                    ' the attachment record carries both.
                    bookInfo.IdSec = id
                    bookInfo.ProgramSec = "GuardataPDF"
                    ' Only the extension becomes ".pdf", and the name is the text after the
                    ' last backslash. "C:\Facturas\A1.xml" gives the name "A1.pdf", read from
                    ' "C:\Facturas\A1.pdf".
                    bookInfo.FileName = Path.ChangeExtension(FullFileNAme, ".pdf").Split("\"c).Last()
                    ' Reads the whole PDF into memory. If the file has become unreadable since the
                    ' File.Exists check, ReadAllBytes throws and the final Update below does not
                    ' run.
                    bookInfo.FileData = File.ReadAllBytes(Path.ChangeExtension(FullFileNAme, ".pdf"))
                    bookInfo.ContentType = "PDF"

                    Dim fileattachId As Integer = bookData.Save(bookInfo)
                    ' IdPDF is set only when the attachment save returns a positive id; otherwise
                    ' whatever IdPDF already held is kept.
                    If fileattachId > 0 Then
                        gMaestraInfo.IdPDF = fileattachId
                    End If
                End If
            End If

            ' A second Update runs for each inserted row that gets this far, whether or not a PDF
            ' was attached, so IdPDF and any other value set after the insert are written.
            If Transaction Is Nothing Then
                'Llamamos al metodo update para asignarle nelas propiedades como idPDF o TipoCambio
                m_gMaestraDAL.Update(gMaestraInfo, conn)
            Else
                m_gMaestraDAL.Update(gMaestraInfo, Transaction)
            End If

            ' For an insert without a transaction this is the value Insert returned; with a
            ' transaction it is the ID read back from the object.
            Return id

            'Modificacion 20/Jul/2015--------------------------------------------------------------------------------

        End Function

        ''' <summary>
        ''' Same flow as the overload above, but with no transaction Update and Insert use the DAL
        ''' overloads without a connection argument. Here the Insert result is used as the id in
        ''' both branches.
        ''' </summary>
        Public Overridable Function Save(ByVal gMaestraInfo As CLS_gMaestraInfo, ByVal FullFileNAme As String, ByVal Transaction As CLS_SqlCommandWithTransaction) As Integer
            If gMaestraInfo Is Nothing Then Exit Function

            'Modificacion 20/Jul/2015--------------------------------------------------------------------------------

            If (gMaestraInfo.ID > 0) Then
                'El id a diferencia de otros satelites debe ser el identificador de gMaestra
                If Transaction Is Nothing Then
                    m_gMaestraDAL.Update(gMaestraInfo)
                Else
                    m_gMaestraDAL.Update(gMaestraInfo, Transaction)
                End If

                Return gMaestraInfo.ID
            End If

            Dim id As Integer = 0

            If Transaction Is Nothing Then
                id = m_gMaestraDAL.Insert(gMaestraInfo)
            Else
                ' Unlike the conn overload, the transaction branch also takes id from Insert's
                ' return value.
                id = m_gMaestraDAL.Insert(gMaestraInfo, Transaction)
            End If

            gMaestraInfo.ID = id

            'Aqui se realizara el loggin de archivos si se anexa XML 
            If Not String.IsNullOrEmpty(FullFileNAme) AndAlso (id > 0 Or Not Transaction Is Nothing) Then
                'Si no existe el archivo pdf entonces no lo guardamos
                If Not File.Exists(Path.ChangeExtension(FullFileNAme, ".pdf")) Then
                    'No estaban enviando un pdf y se entro en pánico en este punto
                Else
                    ' Same attachment rules as the conn overload: its own CLS_FileAttach on
                    ' CONFIG.SystemConnectionString, and with a transaction it is entered even
                    ' when id is 0.
                    Dim bookData As New CLS_FileAttach() With {.ConnectionString = CONFIG.SystemConnectionString}
                    Dim bookInfo As New CLS_FileAttachInfo()

                    bookInfo.AttachDate = Now.Date
                    bookInfo.IdSec = id
                    bookInfo.ProgramSec = "GuardataPDF"
                    ' Only the extension is swapped. "C:\Facturas\A1.xml" gives the name
                    ' "A1.pdf", read from "C:\Facturas\A1.pdf".
                    bookInfo.FileName = Path.ChangeExtension(FullFileNAme, ".pdf").Split("\"c).Last()
                    bookInfo.FileData = File.ReadAllBytes(Path.ChangeExtension(FullFileNAme, ".pdf"))
                    bookInfo.ContentType = "PDF"

                    Dim fileattachId As Integer = bookData.Save(bookInfo)
                    ' As above, IdPDF changes only for a positive attachment id.
                    If fileattachId > 0 Then
                        gMaestraInfo.IdPDF = fileattachId
                    End If
                End If
            End If

            ' This second Update writes IdPDF and the new ID for the inserted row.
            If Transaction Is Nothing Then
                'Llamamos al metodo update para asignarle nelas propiedades como idPDF o TipoCambio
                m_gMaestraDAL.Update(gMaestraInfo)
            Else
                m_gMaestraDAL.Update(gMaestraInfo, Transaction)
            End If

            Return id

            'Modificacion 20/Jul/2015--------------------------------------------------------------------------------

        End Function


        Public Function UpdateIdAgrupaciones(ByVal newIdAgrupacion As Integer, ByVal oldIdAgrupacion As Integer, ByVal transaction As CLS_SqlCommandWithTransaction) As Integer
            Try
                ' The DAL receives gMaestraDAL.BookName together with the new and old grouping ids
                ' and runs on the given transaction. A failure message reads
                ' "UpdateIdAgrupaciones: " followed by the original message.
                Return gMaestraDAL.UpdateIdAgrupaciones(gMaestraDAL.BookName, newIdAgrupacion, oldIdAgrupacion, transaction)
            Catch ex As Exception
                Throw New Exception(String.Format("UpdateIdAgrupaciones: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>Verifica que existan comprobantes que se pueden timbrar</summary>
        Public Function ExistenFacturas(ByVal IdAgrupacion As Integer) As Boolean
            Try
                ' A failure message gets the prefix "ExistenFacturas: ".
                Return gMaestraDAL.ExistenFacturas(IdAgrupacion)
            Catch ex As Exception
                Throw New Exception(String.Format("ExistenFacturas: {0}", ex.Message))
            End Try
        End Function

        Public Overridable Function Delete(ByVal Id As Integer) As Integer
            Try
                ' Returns whatever the DAL's Delete returns for this Id.
                Return m_gMaestraDAL.Delete(Id)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Function

        Public Overridable Sub AltergMaestra()
            Try
                m_gMaestraDAL.AltergMaestra()
            Catch ex As Exception
                ' Throw ex rethrows the same exception object, so its type and message are kept.
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' The default Origen here is a list of single-quoted names, the same text
        ''' GetResumenMensual uses as its default; the string goes to the DAL unchanged.
        ''' </summary>
        Public Overridable Function GetRangofechas(ByVal FechaInicial As String, ByVal FechaFinal As String, ByVal MostrarCancelados As Boolean, Optional Origen As String = "'Clientes','Proveedores','Recibos de Nómina'") As DataTable
            Try
                Return m_gMaestraDAL.GetRangofechas(FechaInicial, FechaFinal, MostrarCancelados, Origen)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Function DownloadXml(ByVal XML As String) As String
            ' There is no Try block; the XML string is handed straight to the DAL and its result
            ' is returned.
            Return m_gMaestraDAL.DownloadXml(XML)
        End Function

        Public Overridable Function DesmarcarPoliza(ByVal Ids As List(Of String)) As Boolean
            ' The list of Ids goes straight to the DAL, and its Boolean result is returned.
            Return m_gMaestraDAL.DesmarcarPoliza(Ids)
        End Function

#End Region

#Region "   [CAMBIAR CRITERIO DE FECHA]"


        ''' <summary>
        ''' Actualiza el mes y el año dependiendo del criterio de fecha
        ''' </summary>
        ''' <param name="gMaestraInfo">Objeto info de Guadata</param>
        ''' <param name="TipoFecha">Tipo de fecha Declarada (Fecha de Facturacion o Fecha de Timbrado)</param>
        ''' <returns>True si la operacion fue realizada; de lo contrario False.</returns>
        ''' <remarks>20150904</remarks>
        Public Function CambiarTipoFecha(ByVal gMaestraInfo As CLS_gMaestraInfo, ByVal TipoFecha As String) As Boolean
            Try
                ' String.Equals here is an ordinal, case-sensitive comparison. Only the exact text
                ' "Fecha de Timbrado" selects the stamping date; any other non-empty value,
                ' including another casing of that text, falls to the invoicing-date branch.
                If String.Equals(TipoFecha, "Fecha de Timbrado") Then
                    ' Exit Try jumps past the Catch to the final Return False, so the
                    ' stamping-date branch leaves a record without a positive ID unchanged. The
                    ' invoicing-date branch has no such ID check.
                    If gMaestraInfo.ID <= 0 Then Exit Try

                    ' Example: a FechaTimbrado of 2 March 2015 gives Mes "Marzo" and Año 2015. A
                    ' value that Convert.ToDateTime cannot convert throws, and the Catch rewraps
                    ' it with the method prefix.
                    gMaestraInfo.Mes = GetNombreMes(Convert.ToDateTime(gMaestraInfo.FechaTimbrado))
                    gMaestraInfo.Año = Convert.ToDateTime(gMaestraInfo.FechaTimbrado).Year

                    ' Uses the Update overload without a connection or transaction argument.
                    gMaestraDAL.Update(gMaestraInfo)
                    Return True
                ElseIf Not String.IsNullOrEmpty(TipoFecha) Then
                    ' Example: a FechaFacturacion in November 2014 gives Mes "Noviembre" and Año
                    ' 2014.
                    gMaestraInfo.Mes = GetNombreMes(gMaestraInfo.FechaFacturacion)
                    gMaestraInfo.Año = gMaestraInfo.FechaFacturacion.Year

                    gMaestraDAL.Update(gMaestraInfo)
                    Return True
                End If
                ' Reached when TipoFecha is Nothing or empty; nothing is changed or saved.
                Return False
            Catch ex As Exception
                Throw New Exception($"gMaestraSAt_BAL.CambiarTipoFecha: {ex.Message}")
            End Try

            ' Reached only through the Exit Try above, when the stamping date is requested for a
            ' record whose ID is 0 or below.
            Return False
        End Function

        ''' <summary>Nombre del mes en español</summary>
        Private Function GetNombreMes(ByVal fecha As Date) As String
            Dim mes As String = ""

            ' Date.Month is always 1 to 12, so one case always matches and the empty starting
            ' value is never returned. Example: any date in August returns "Agosto".
            Select Case fecha.Month
                Case 1
                    mes = "Enero"
                Case 2
                    mes = "Febrero"
                Case 3
                    mes = "Marzo"
                Case 4
                    mes = "Abril"
                Case 5
                    mes = "Mayo"
                Case 6
                    mes = "Junio"
                Case 7
                    mes = "Julio"
                Case 8
                    mes = "Agosto"
                Case 9
                    mes = "Septiembre"
                Case 10
                    mes = "Octubre"
                Case 11
                    mes = "Noviembre"
                Case 12
                    mes = "Diciembre"
            End Select

            Return mes
        End Function

#End Region

#Region "   [REPORTES DE RESUMEN ANUAL Y MENSUAL]"

        ''' <summary>Obtiene un reporte de resumen mensual de comprobantes</summary>
        ''' <remarks>20 Jul 2015</remarks>
        Public Overridable Function GetOrCreateResumenMensual() As Integer
            ' Looks up the definition by name and reuses it if it exists with a positive Id;
            ' otherwise it starts a new CLS_ReportInfo. Name, description, type and SQL are then
            ' overwritten in either case.
            Dim reportId As Integer = 0
            Dim data As New CLS_MAESTRA()
            Dim configTable As String = data.GetHeaderTableName("gGeneralConfig")
            ' Every occurrence of the token "@GeneralConfig@" in the script resource is replaced
            ' with the header table name that CLS_MAESTRA returns for "gGeneralConfig".
            Dim sql As String = My.Resources.scr_Guardata_ResumenMensual.Replace("@GeneralConfig@", configTable)
            Dim reportData As New CLS_ReportBAL()
            Dim report As CLS_ReportInfo = reportData.GetReport("Guardata_ResumenMensual")

            If report Is Nothing OrElse report.Id <= 0 Then report = New CLS_ReportInfo

            With report
                .Name = "Guardata_ResumenMensual"
                .Description = "Reporte resumen mensual de los comprobantes de Guardata."
                .ReportType = CLS_ReportInfo.eReportType.SQL
                .SQLStatement = sql

                ' Each FilterName matches a parameter name that GetResumenMensual passes to its
                ' stored procedure. The field types NUMERO, TEXTO and CLAVE are stored exactly as
                ' written.
                Dim questions As New List(Of CLS_ReportQuestionInfo)
                Dim question As New CLS_ReportQuestionInfo

                question.FilterName = "@ANIO"
                question.FilterPrompt = "Año"
                question.FieldType = "NUMERO"
                question.CompareOperator = "="
                questions.Add(question)

                question = New CLS_ReportQuestionInfo
                question.FilterName = "@MES"
                question.FilterPrompt = "Mes"
                question.FieldType = "NUMERO"
                question.CompareOperator = "="
                questions.Add(question)

                question = New CLS_ReportQuestionInfo
                question.FilterName = "@CANCELADOS"
                question.FilterPrompt = "Cancelados"
                question.FieldType = "NUMERO"
                question.CompareOperator = "="
                questions.Add(question)

                question = New CLS_ReportQuestionInfo
                question.FilterName = "@ORIGEN"
                question.FilterPrompt = "Origen"
                question.FieldType = "TEXTO"
                question.CompareOperator = "="
                questions.Add(question)

                question = New CLS_ReportQuestionInfo
                question.FilterName = "@INICIALES"
                question.FilterPrompt = "Iniciales"
                question.FieldType = "CLAVE"
                question.CompareOperator = "="
                questions.Add(question)

                ' The definition and its questions are saved only when ActualizarPorChk is True on
                ' the report object; otherwise nothing is written and this questions list is
                ' discarded.
                If .ActualizarPorChk Then reportId = reportData.Save(report, questions)

                ' Result rule: if .Id is positive at this point, that Id is returned. Otherwise
                ' the result is the value from Save, or 0 when Save did not run. Example: a new
                ' report whose save returns 42 and leaves .Id unset returns 42.
                If .Id > 0 Then
                    reportId = .Id
                Else
                    reportId = reportId
                End If
            End With

            Return reportId
        End Function

        ''' <summary>Obtiene o crea el reporte de resumen anual de gMaestra</summary>
        ''' <returns>Identificador del reporte</returns>
        ''' <remarks>20/Ago/2015</remarks>
        Public Overridable Function GetOrCreateResumenAnual() As Integer
            ' Same get-or-create flow as the monthly report, using the annual script and three
            ' filters, @ANIO, @ORIGEN and @INICIALES, which are the names GetResumenAnual passes.
            Dim reportId As Integer = 0
            Dim data As New CLS_MAESTRA()
            Dim configTable As String = data.GetHeaderTableName("gGeneralConfig")
            Dim sql As String = My.Resources.scr_ResumenAnualGuardata.Replace("@GeneralConfig@", configTable)
            Dim reportData As New CLS_ReportBAL()
            Dim report As CLS_ReportInfo = reportData.GetReport("Guardata_ResumenAnual")

            If report Is Nothing OrElse report.Id <= 0 Then report = New CLS_ReportInfo

            With report
                .Name = "Guardata_ResumenAnual"
                .Description = "Reporte resumen anual de los comprobantes de Guardata."
                .ReportType = CLS_ReportInfo.eReportType.SQL
                .SQLStatement = sql

                Dim questions As New List(Of CLS_ReportQuestionInfo)
                Dim question As New CLS_ReportQuestionInfo

                question.FilterName = "@ANIO"
                question.FilterPrompt = "Año"
                question.FieldType = "NUMERO"
                question.CompareOperator = "="
                questions.Add(question)

                question = New CLS_ReportQuestionInfo()
                question.FilterName = "@ORIGEN"
                question.FilterPrompt = "Origen"
                question.FieldType = "TEXTO"
                question.CompareOperator = "="
                questions.Add(question)

                question = New CLS_ReportQuestionInfo
                question.FilterName = "@INICIALES"
                question.FilterPrompt = "Iniciales"
                question.FieldType = "Clave"
                question.CompareOperator = "="
                questions.Add(question)

                ' Saved only when ActualizarPorChk is True; the Id-or-Save result rule is the same
                ' as in the monthly report.
                If .ActualizarPorChk Then reportId = reportData.Save(report, questions)

                If .Id > 0 Then
                    reportId = .Id
                Else
                    reportId = reportId
                End If
            End With

            Return reportId
        End Function

        ''' <summary>Obtiene un reporte de resumen mensual de comprobantes cancelados</summary>
        ''' <returns>Identificador del reporte</returns>
        ''' <remarks>08 Oct 2015</remarks>
        Public Overridable Function GetOrCreateResumenMensualCancelados() As Integer
            ' Same flow as the monthly report, but the name comes from
            ' ResumenMensualCanceladosReportName and the script resource is used as it is, with no
            ' @GeneralConfig@ replacement.
            Dim reportId As Integer = 0
            Dim data As New CLS_MAESTRA()
            Dim configTable As String = data.GetHeaderTableName("gGeneralConfig")
            Dim sql As String = My.Resources.scr_Guardata_ResumenMensualCancelados
            Dim reportData As New CLS_ReportBAL()
            Dim report As CLS_ReportInfo = reportData.GetReport(ResumenMensualCanceladosReportName)

            If report Is Nothing OrElse report.Id <= 0 Then report = New CLS_ReportInfo

            With report
                .Name = ResumenMensualCanceladosReportName
                .Description = "Reporte resumen mensual de los comprobantes cancelados de Guardata."
                .ReportType = CLS_ReportInfo.eReportType.SQL
                .SQLStatement = sql

                ' There is no @CANCELADOS filter here; the four filters match the parameters
                ' GetResumenMensualCancelados passes.
                Dim questions As New List(Of CLS_ReportQuestionInfo)
                Dim question As New CLS_ReportQuestionInfo

                question.FilterName = "@ANIO"
                question.FilterPrompt = "Año"
                question.FieldType = "NUMERO"
                question.CompareOperator = "="
                questions.Add(question)

                question = New CLS_ReportQuestionInfo
                question.FilterName = "@MES"
                question.FilterPrompt = "Mes"
                question.FieldType = "NUMERO"
                question.CompareOperator = "="
                questions.Add(question)

                question = New CLS_ReportQuestionInfo()
                question.FilterName = "@ORIGEN"
                question.FilterPrompt = "Origen"
                question.FieldType = "TEXTO"
                question.CompareOperator = "="
                questions.Add(question)

                question = New CLS_ReportQuestionInfo
                question.FilterName = "@INICIALES"
                question.FilterPrompt = "Iniciales"
                question.FieldType = "CLAVE"
                question.CompareOperator = "="
                questions.Add(question)

                ' Saved only when ActualizarPorChk is True; the Id-or-Save result rule is the same
                ' as above.
                If .ActualizarPorChk Then reportId = reportData.Save(report, questions)

                If .Id > 0 Then
                    reportId = .Id
                Else
                    reportId = reportId
                End If
            End With

            Return reportId
        End Function

        ''' <summary>Obtiene el resumen anual de comprobantes</summary>
        ''' <param name="Anio">Año de busqueda</param>
        Public Function GetResumenAnual(ByVal Anio As Integer, ByVal Origen As String) As DataTable
            ' Unlike GetResumenMensual, an empty or Nothing Origen is passed on as it is, with no
            ' default list.
            Dim args As New Hashtable

            args.Add("@ANIO", Anio)
            args.Add("@ORIGEN", Origen)
            ' @INICIALES is read from gUsuario.Iniciales at call time, so the same year and origin
            ' can give different rows for different values there.
            args.Add("@INICIALES", gUsuario.Iniciales)

            ' Runs USP_RPT_Guardata_ResumenAnual on CONFIG.SystemConnectionString, not on a
            ' connection from the caller.
            Return SqlHelper.GetTableFromStoredProcedure("USP_RPT_Guardata_ResumenAnual", args, CONFIG.SystemConnectionString)
        End Function

        ''' <summary>Obtiene el resumen mensual de comprobantes</summary>
        ''' <param name="Anio">Año de busqueda</param>
        ''' <param name="Mes">Mes de busqueda</param>
        ''' <param name="MostrarCancelados">Cancelados</param>
        ''' <param name="Origen">Origen</param>
        ''' <remarks>15 jul 2015</remarks>
        Public Overridable Function GetResumenMensual(ByVal Anio As Integer, ByVal Mes As Integer, ByVal MostrarCancelados As Boolean, ByVal Origen As String) As DataTable
            ' When Origen is empty, the default is a list of three single-quoted names, the same
            ' default GetRangofechas uses.
            If String.IsNullOrEmpty(Origen) Then Origen = "'Clientes','Proveedores','Recibos de Nómina'"
            Dim args As New Hashtable
            args.Add("@ANIO", Anio)
            args.Add("@MES", Mes)
            ' The Boolean is sent as 1 or 0; IIf returns Object, so the Hashtable holds a boxed
            ' Integer.
            args.Add("@CANCELADOS", IIf(MostrarCancelados, 1, 0))
            args.Add("@ORIGEN", Origen)
            args.Add("@INICIALES", gUsuario.Iniciales)
            ' Only this call passes the extra argument 9999 to SqlHelper; the annual and cancelled
            ' queries use the three-argument form.
            Return SqlHelper.GetTableFromStoredProcedure("USP_RPT_Guardata_ResumenMensual", args, CONFIG.SystemConnectionString, 9999)
        End Function

        ''' <summary>Obtiene el resumen mensual de comprobantes cancelados</summary>
        ''' <param name="Anio">Año de busqueda</param>
        ''' <param name="Mes">Mes de busqueda</param>
        ''' <param name="Origen">Origen</param>
        ''' <remarks>08 Oct 2015</remarks>
        Public Overridable Function GetResumenMensualCancelados(ByVal Anio As Integer, ByVal Mes As Integer, ByVal Origen As String, ByVal NombreReporte As String) As DataTable
            ' The Origen default matches the one in GetResumenMensual.
            If String.IsNullOrEmpty(Origen) Then Origen = "'Clientes','Proveedores','Recibos de Nómina'"
            Dim args As New Hashtable

            args.Add("@ANIO", Anio)
            args.Add("@MES", Mes)
            args.Add("@ORIGEN", Origen)
            args.Add("@INICIALES", gUsuario.Iniciales)

            ' The procedure name is built from NombreReporte: "ResumenX" becomes
            ' "USP_RPT_ResumenX". The call works only if a procedure with that exact name exists
            ' on CONFIG.SystemConnectionString.
            Return SqlHelper.GetTableFromStoredProcedure(String.Format("USP_RPT_{0}", NombreReporte), args, CONFIG.SystemConnectionString)
        End Function

#End Region

    End Class

End Namespace
