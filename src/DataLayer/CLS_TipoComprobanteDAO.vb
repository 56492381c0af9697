' Reads and writes the table of voucher (CFD) types that lives in the book named by
' m_BookNamePrefix. Inserts and updates go through Functions.InsertinBook/UpdateinBook with a list
' of field/value pairs. Every read first resolves the physical header table through
' CLS_MAESTRA.GetHeaderTableName and then queries it, always excluding rows with num_doc <= 0.
' Each returned DataRow is turned into a CLS_TipoComprobanteInfo by GetTipoComprobante(Row). The
' Verify methods seed default types: they load the current list once, insert whichever defaults no
' existing entry matches, and for PAGOS also attach a report file and record its layout.
Imports System.Text
Imports LORVAVEX.PROCNASA.DataAccess.SqlHelper
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.CLS_ComprobanteInfo
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL
Namespace DataLayer
Public Class CLS_TipoComprobanteDAO
    Inherits CLS_BaseDataObject

#Region " propiedades "

    ''' <summary>
    ''' Book prefix that identifies the voucher-type book; BookName exposes the same value, and
    ''' FindBy looks the table up through BookName while every other method uses this constant
    ''' directly.
    ''' </summary>
    Public Const m_BookNamePrefix As String = "eFact_OperType"
    Public Shared ReadOnly Property BookName As String
        Get
            Return m_BookNamePrefix
        End Get
    End Property

#End Region

#Region " constructores "


#End Region

#Region " funciones "

    ''' <summary>
    ''' Field names and types here must stay in step with Update. IsRetencion is sent as Numeric,
    ''' which is why callers set it to 0 or 1. The report columns are not part of this list; they
    ''' are written only by InsertReportLayout.
    ''' </summary>
    Public Function Insert(TipoInfo As CLS_TipoComprobanteInfo) As Integer

        Try

            Dim FV As New List(Of CLS_FieldValues)

            FV.Add(New CLS_FieldValues("TypeDescription", TipoInfo.Descripcion, ModEnums.FieldType.Text))
            FV.Add(New CLS_FieldValues("CfdType", TipoInfo.TipoCfd, ModEnums.FieldType.Numeric))
            FV.Add(New CLS_FieldValues("CFDDirection", TipoInfo.CFDDirection, ModEnums.FieldType.Numeric))
            FV.Add(New CLS_FieldValues("EsRetencion", TipoInfo.IsRetencion, ModEnums.FieldType.Numeric))
            FV.Add(New CLS_FieldValues("TipoOperacion", TipoInfo.TipoOperacion, ModEnums.FieldType.Numeric))

            Return Functions.InsertinBook(m_BookNamePrefix, FV, Nothing, ConnectionString)

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Sends the same five fields as Insert, targeting the book row whose number is TipoInfo.Id;
    ''' ReportName, Report and ReportType are left untouched.
    ''' </summary>
    Public Function Update(TipoInfo As CLS_TipoComprobanteInfo) As Integer

        Try

            Dim FV As New List(Of CLS_FieldValues)

            FV.Add(New CLS_FieldValues("TypeDescription", TipoInfo.Descripcion, ModEnums.FieldType.Text))
            FV.Add(New CLS_FieldValues("CfdType", TipoInfo.TipoCfd, ModEnums.FieldType.Numeric))
            FV.Add(New CLS_FieldValues("CFDDirection", TipoInfo.CFDDirection, ModEnums.FieldType.Numeric))
            FV.Add(New CLS_FieldValues("EsRetencion", TipoInfo.IsRetencion, ModEnums.FieldType.Numeric))
            FV.Add(New CLS_FieldValues("TipoOperacion", TipoInfo.TipoOperacion, ModEnums.FieldType.Numeric))

            Return Functions.UpdateinBook(m_BookNamePrefix, FV, Nothing, TipoInfo.Id, ConnectionString)

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Writes the report columns directly on the header row whose num_doc equals TipoInfo.Id, using
    ''' parameters so the name and content need no quoting. The return value is whatever
    ''' ExecuteNonQuery yields for the update.
    ''' </summary>
    Public Function InsertReportLayout(TipoInfo As CLS_TipoComprobanteInfo, StreamReport As String) As Integer

        Try

            Dim Comando As String = ""
            Dim HeaderTable As String = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(m_BookNamePrefix)
            Comando = $"update {HeaderTable} set ReportName=@ReportName,Report=@Report,ReportType=@ReportType where(num_doc=@num_doc)"

            Dim Params() As String = {"@ReportName", "@Report", "@ReportType", "@num_doc"}
            Dim Vals() As Object = {TipoInfo.ReportName, StreamReport, TipoInfo.ReportType, TipoInfo.Id}

            Return ExecuteNonQuery(Comando, Params, Vals)

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Looks up one type by its document number. The header table name and the query both use
    ''' CONFIG.SystemConnectionString, not this instance's ConnectionString. An id of 0 or below can
    ''' never match because of the num_doc&gt;0 filter, so the result is Nothing.
    ''' </summary>
    Public Function GetTipoComprobante(TipoOperacion As Integer) As CLS_TipoComprobanteInfo

        Try
            Dim TipoComprobanteInfo As CLS_TipoComprobanteInfo = Nothing
            Dim TipoId As Integer = TipoOperacion

            'la tabla de los reportes
            Dim HeaderTable As String = New CLS_MAESTRA With {.ConnectionString = CONFIG.SystemConnectionString.ToString}.GetHeaderTableName(m_BookNamePrefix)

            'consulta en la tabla tipos de comprobante
            Dim Tbl = ExecuteDatatable(String.Format("select * from {0} where (num_doc>0)and(num_doc={1})", HeaderTable, TipoId), CONFIG.SystemConnectionString.ToString)
            'se verifica que no venga vacio
            If Tbl IsNot Nothing AndAlso Tbl.Rows.Count > 0 Then
                'se pasa el registro encontrado en la tabla
                Dim Row As DataRow = Tbl.Rows(0)
                TipoComprobanteInfo = GetTipoComprobante(Row)
            End If
            Return TipoComprobanteInfo

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Same lookup as the overload above, but the query runs through the caller's transaction
    ''' object. The header table name is still resolved over the system connection, outside that
    ''' transaction.
    ''' </summary>
    Public Function GetTipoComprobante(TipoOperacion As Integer,
                                       Transaction As CLS_SqlCommandWithTransaction) As CLS_TipoComprobanteInfo

        Try
            Dim TipoComprobanteInfo As CLS_TipoComprobanteInfo = Nothing
            Dim TipoId As Integer = TipoOperacion

            'la tabla de los reportes
            Dim HeaderTable As String = New CLS_MAESTRA With {.ConnectionString = CONFIG.SystemConnectionString.ToString}.GetHeaderTableName(m_BookNamePrefix)

            'consulta en la tabla tipos de comprobante
            Dim sSQL As String = String.Format("select * from {0} where (num_doc>0)and(num_doc={1})", HeaderTable, TipoId)

            Dim Tbl As DataTable = Transaction.ExecuteScalar(sSQL)

            'se verifica que no venga vacio
            If Tbl IsNot Nothing AndAlso Tbl.Rows.Count > 0 Then
                'se pasa el registro encontrado en la tabla
                Dim Row As DataRow = Tbl.Rows(0)
                TipoComprobanteInfo = GetTipoComprobante(Row)
            End If
            Return TipoComprobanteInfo
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Matches TypeDescription exactly after doubling single quotes; a null description is searched
    ''' as an empty string. Because "top 1" has no order by, when several rows share a description
    ''' this query does not fix which one comes back. Returns Nothing when there is no match.
    ''' </summary>
    Public Function GetTipoComprobanteByDescription(Description As String) As CLS_TipoComprobanteInfo

        Try
            Dim TipoComprobanteInfo As CLS_TipoComprobanteInfo = Nothing

            'la tabla de los reportes
            Dim HeaderTable As String = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(m_BookNamePrefix)

            'consulta en la tabla tipos de comprobante
            Dim Tbl As DataTable = ExecuteDatatable(String.Format("select top 1 * from {0} where (num_doc>0)and({1}='{2}')", HeaderTable, "TypeDescription", If(Description, "").Replace("'", "''")), ConnectionString)
            'se verifica que no venga vacio
            If Tbl IsNot Nothing AndAlso Tbl.Rows.Count > 0 Then
                'se pasa el registro encontrado en la tabla
                Dim Row As DataRow = Tbl.Rows(0)
                TipoComprobanteInfo = GetTipoComprobante(Row)
            End If
            Return TipoComprobanteInfo

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Loads every valid row, then filters in memory with DataTable.Select on the description
    ''' 'RECIBOS DE NOMINA', the same text VerifyReciboNEtCFDTypes inserts. If no row has that
    ''' description, the result is Nothing.
    ''' </summary>
    Public Function GetReciboNetTipoComprobante() As CLS_TipoComprobanteInfo

        Try
            Dim TipoComprobanteInfo As CLS_TipoComprobanteInfo = Nothing


            'la tabla de los reportes
            Dim HeaderTable As String = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(m_BookNamePrefix)

            'consulta en la tabla tipos de comprobante
            Dim Tbl As DataTable = ExecuteDatatable(String.Format("select * from {0} where (num_doc>0)", HeaderTable), ConnectionString)
            'se verifica que no venga vacio
            If Tbl IsNot Nothing AndAlso Tbl.Rows.Count > 0 Then
                'se pasa el registro encontrado en la tabla
                'Busco el TipoComprobante Recibo de nomina e
                'inserto el siguiente renglon en el arreglo Row
                Dim Row() As DataRow = Tbl.Select("TypeDescription = 'RECIBOS DE NOMINA'")
                If Row.Length > 0 Then
                    TipoComprobanteInfo = GetTipoComprobante(Row(0))
                End If
            End If
            Return TipoComprobanteInfo

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Central row-to-object mapping used by every read here. The row must contain all ten named
    ''' columns, or the indexer throws. Null numeric columns are skipped and keep the object's
    ''' defaults. Text columns go through ToString.Trim, so a DBNull becomes "". Any failure is
    ''' rethrown as a plain Exception whose message is prefixed with this method's name.
    ''' </summary>
    Public Function GetTipoComprobante(Row As DataRow) As CLS_TipoComprobanteInfo

        Dim Tc As CLS_TipoComprobanteInfo = Nothing
        Try

            Tc = New CLS_TipoComprobanteInfo
            With Tc

                If Not IsDBNull(Row("NUM_DOC")) Then
                    .Id = Row("NUM_DOC")
                End If

                If Not IsDBNull(Row("TipoOperacion")) Then
                    .TipoOperacion = Row("TipoOperacion")
                End If

                .Descripcion = Row("TypeDescription").ToString.Trim

                If Not IsDBNull(Row("CFDType")) Then
                    .TipoCfd = Row("CFDType")
                End If

                If Not IsDBNull(Row("CFDDirection")) Then
                    .CFDDirection = Row("CFDDirection")
                End If

                .ReportName = Row("ReportName").ToString.Trim
                .Report = Row("Report").ToString.Trim
                .ReportType = Row("ReportType").ToString.Trim


                If Not IsDBNull(Row("EsRetencion")) Then
                    ' Convert.ToBoolean turns the stored numeric flag into a Boolean: 0 gives
                    ' False, 1 (as Insert stores for RETENCIONES) gives True.
                    .IsRetencion = Convert.ToBoolean(Row("EsRetencion"))
                End If
            End With
            Return Tc
        Catch ex As Exception
            Dim Msg As String = $"CLS_TipoComprobanteDAO.GetTipoComprobante: {ex.Message}"
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
    End Function


    ''' <summary>
    ''' Unlike FindBy, this returns an empty list rather than Nothing when the table has no valid
    ''' rows.
    ''' </summary>
    Public Function GetTiposComprobante() As List(Of CLS_TipoComprobanteInfo)

        Try
            Dim List As New List(Of CLS_TipoComprobanteInfo)
            Dim Table As DataTable = GetTiposComprobanteTable()
            If Table IsNot Nothing AndAlso Table.Rows.Count > 0 Then
                For Each Row As DataRow In Table.Rows
                    Dim TipoComprobante As CLS_TipoComprobanteInfo = GetTipoComprobante(Row)
                    List.Add(TipoComprobante)
                Next
            End If

            Return List

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Keeps only rows with CFDDirection = 0, the same value FindBy uses for FacturasEmitidas.
    ''' Types seeded as FacturasRecibidas or RecibosEmitidos are left out.
    ''' </summary>
    Public Function GetTiposComprobanteParaEmision() As List(Of CLS_TipoComprobanteInfo)

        Try
            Dim List As New List(Of CLS_TipoComprobanteInfo)
            Dim Table As DataTable = GetTiposComprobanteTable()
            If Table IsNot Nothing AndAlso Table.Rows.Count > 0 Then
                For Each Row As DataRow In Table.Select(String.Format("{0} = {1}", "CFDDirection", 0), "", DataViewRowState.CurrentRows)
                    List.Add(GetTipoComprobante(Row))
                Next
            End If

            Return List

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Raw table of all valid types over this instance's ConnectionString; GetTiposComprobante and
    ''' GetTiposComprobanteParaEmision both build on it.
    ''' </summary>
    Public Function GetTiposComprobanteTable() As DataTable

        Try

            'la tabla de los reportes
            Dim HeaderTable As String = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(m_BookNamePrefix)
            Return ExecuteDatatable(String.Format("select * from {0} where (num_doc>0)", HeaderTable), ConnectionString)

        Catch ex As Exception
            Throw ex
        End Try

    End Function


    ''' <summary>
    ''' The left join keeps types with no attachment; their dbFilesAttach columns come back null.
    ''' Attachments are matched on IdSec = num_doc with ProgramSec 'eFact', the same ProgramSec
    ''' VerifyDefaultCFDTypes saves the payments report under.
    ''' </summary>
    Public Function GetTiposComprobanteTableWhitReport() As DataTable

        Try

            'la tabla de los reportes
            Dim HeaderTable As String = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(m_BookNamePrefix)
            Return ExecuteDatatable("select e.*, fa.* from " & HeaderTable & " e left join dbFilesAttach fa on (e.num_doc=fa.IdSec)and(fa.ProgramSec='eFact')" & " where (num_doc>0)", ConnectionString)

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Seeds the default types. The existing list is loaded once, so a row inserted during this run
    ''' is not seen by the later Find calls. Each block builds a fresh TcInfo and inserts it only if
    ''' List.Find, using that TcInfo's FindBy as the predicate, returns Nothing. Inserts go through
    ''' Dao, while the closing InsertReportLayout runs on this instance.
    ''' </summary>
    Public Sub VerifyDefaultCFDTypes()

        Try

            ' Separate DAO instance; List, every Find and every Insert below go through it.
            Dim Dao As New CLS_TipoComprobanteDAO
            Dim List As List(Of CLS_TipoComprobanteInfo) = Dao.GetTiposComprobante()
            Dim TcInfo As New CLS_TipoComprobanteInfo
            Dim TipoReturn As CLS_TipoComprobanteInfo = Nothing
            Dim Result As Integer = 0

            'facturas utilizadas por default
            TcInfo.TipoCfd = TypeCFD.Ingreso
            TcInfo.TipoOperacion = TipoOperacion.Factura
            TcInfo.CFDDirection = eCFDDirection.FacturasEmitidas
            TcInfo.Descripcion = "FACTURAS"
            TcInfo.IsRetencion = 0

            ' TipoReturn is overwritten by each block, so after the PAGOS block it refers only to
            ' the PAGOS entry, which the report step below relies on.
            TipoReturn = List.Find(AddressOf TcInfo.FindBy)
            If TipoReturn Is Nothing Then
                Result = Dao.Insert(TcInfo)
            End If

            'notas de crédito utilizados por default
            TcInfo = New CLS_TipoComprobanteInfo
            TcInfo.TipoCfd = TypeCFD.Egreso
            TcInfo.TipoOperacion = TipoOperacion.NotaCredito
            TcInfo.CFDDirection = eCFDDirection.FacturasEmitidas
            TcInfo.Descripcion = "NOTAS DE CRÉDITO"
            TcInfo.IsRetencion = 0

            TipoReturn = List.Find(AddressOf TcInfo.FindBy)
            If TipoReturn Is Nothing Then
                Dao.Insert(TcInfo)
            End If

            'facturas recibidas utilizadas por default
            TcInfo = New CLS_TipoComprobanteInfo
            ' TipoOperacion is left at the object's default here; this entry and RETENCIONES
            ' differ only in description and IsRetencion.
            TcInfo.TipoCfd = TypeCFD.Ingreso
            TcInfo.CFDDirection = eCFDDirection.FacturasRecibidas
            TcInfo.Descripcion = "FACTURAS RECIBIDAS"
            TcInfo.IsRetencion = 0

            TipoReturn = List.Find(AddressOf TcInfo.FindBy)
            If TipoReturn Is Nothing Then
                Result = Dao.Insert(TcInfo)
            End If

            'retenciones utilizadas por default
            TcInfo = New CLS_TipoComprobanteInfo
            TcInfo.TipoCfd = TypeCFD.Ingreso
            TcInfo.CFDDirection = eCFDDirection.FacturasRecibidas
            TcInfo.Descripcion = "RETENCIONES"
            ' The only default with IsRetencion = 1; after the Boolean mapping it reads back as
            ' True.
            TcInfo.IsRetencion = 1

            TipoReturn = List.Find(AddressOf TcInfo.FindBy)
            If TipoReturn Is Nothing Then
                Dao.Insert(TcInfo)
            End If


            'Traslados usados por default
            TcInfo = New CLS_TipoComprobanteInfo
            TcInfo.TipoCfd = TypeCFD.Traslado
            TcInfo.TipoOperacion = TipoOperacion.Traslado
            TcInfo.CFDDirection = eCFDDirection.FacturasEmitidas
            TcInfo.Descripcion = "TRASLADOS"
            TcInfo.IsRetencion = 0

            TipoReturn = List.Find(AddressOf TcInfo.FindBy)
            If TipoReturn Is Nothing Then
                Dao.Insert(TcInfo)
            End If


            'Pagos usados por default
            TcInfo = New CLS_TipoComprobanteInfo
            TcInfo.TipoCfd = TypeCFD.Pago
            TcInfo.TipoOperacion = TipoOperacion.Pago
            TcInfo.CFDDirection = eCFDDirection.FacturasEmitidas
            TcInfo.Descripcion = "PAGOS"
            TcInfo.IsRetencion = 0

            TipoReturn = List.Find(AddressOf TcInfo.FindBy)
            If TipoReturn Is Nothing Then
                Result = Dao.Insert(TcInfo)
            End If


            ' From here on the code depends on Result and TipoReturn as they were left by the
            ' PAGOS block just above.
            Dim ReportByte = My.Resources.RPT_FacturakPagos_11
            Dim FAO As New CLS_FileAttach
            Dim FAI As New CLS_FileAttachInfo
            ' If PAGOS already existed, its Id replaces Result. Otherwise Result keeps whatever
            ' Dao.Insert returned for the new row.
            If TipoReturn IsNot Nothing Then
                Result = TipoReturn.Id
            End If
            FAI.ProgramSec = "eFact"
            FAI.IdSec = Result
            FAI.AttachDate = Now
            FAI.FileName = "RPT_FacturakPagos_11.rpt"
            FAI.FileData = ReportByte
            ' The report file is saved under ProgramSec 'eFact' and IdSec = Result, but only when
            ' GetFileAttach finds no file data. Repeated runs therefore do not store it twice.
            Dim FAO_Report As CLS_FileAttachInfo = FAO.GetFileAttach(FAI.ProgramSec, FAI.IdSec, True)
            If FAO_Report.FileData Is Nothing Then
                FAO.Save(FAI)
            End If

            'inicializa Result hasta el numero de documento
            If Result = 0 Then
                Result = TipoReturn.Id
            End If

            ' TcInfo still holds the PAGOS values; giving it Id = Result makes InsertReportLayout
            ' update that PAGOS header row.
            TcInfo.ReportName = FAI.FileName
            TcInfo.ReportType = "Rpt"
            TcInfo.Id = Result
            ' Passing "" stores an empty Report column and sets only the name and type. The report
            ' bytes themselves live in the attachment saved above.
            InsertReportLayout(TcInfo, "")

            'Pagos recibidos usados por default
            TcInfo = New CLS_TipoComprobanteInfo
            ' Received payments mirror PAGOS but with the FacturasRecibidas direction; no report
            ' is attached for this entry.
            TcInfo.TipoCfd = TypeCFD.Pago
            TcInfo.TipoOperacion = TipoOperacion.Pago
            TcInfo.CFDDirection = eCFDDirection.FacturasRecibidas
            TcInfo.Descripcion = "PAGOS RECIBIDOS"
            TcInfo.IsRetencion = 0

            TipoReturn = List.Find(AddressOf TcInfo.FindBy)
            If TipoReturn Is Nothing Then
                Result = Dao.Insert(TcInfo)
            End If


            'anticipos utilizados por default
            TcInfo = New CLS_TipoComprobanteInfo
            TcInfo.TipoCfd = TypeCFD.Ingreso
            TcInfo.TipoOperacion = TipoOperacion.Anticipos
            TcInfo.CFDDirection = eCFDDirection.FacturasEmitidas
            TcInfo.Descripcion = "ANTICIPOS"
            TcInfo.IsRetencion = 0

            TipoReturn = List.Find(AddressOf TcInfo.FindBy)
            If TipoReturn Is Nothing Then
                Result = Dao.Insert(TcInfo)
            End If


        Catch ex As Exception
            Dim Msg As String = $"CLS_TipoComprobanteDAO.VerifyDefaultCFDTypes(): {ex.Message}"
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try

    End Sub

#Region "Recibo Net"
    ''' <summary>
    ''' Seeds the single payroll-receipt type that GetReciboNetTipoComprobante later looks up by
    ''' description. The error message reuses the VerifyDefaultCFDTypes name.
    ''' </summary>
    Public Sub VerifyReciboNEtCFDTypes()

        Try

            Dim Dao As New CLS_TipoComprobanteDAO
            Dim List As List(Of CLS_TipoComprobanteInfo) = Dao.GetTiposComprobante()
            Dim TcInfo As New CLS_TipoComprobanteInfo

            ' TipoOperacion and IsRetencion keep the object's defaults, so Insert writes those
            ' default values.
            TcInfo.TipoCfd = TypeCFD.Egreso
            TcInfo.CFDDirection = eCFDDirection.RecibosEmitidos
            TcInfo.Descripcion = "RECIBOS DE NOMINA"

            Dim TipoReturn As CLS_TipoComprobanteInfo = List.Find(AddressOf TcInfo.FindBy)
            If TipoReturn Is Nothing Then
                Dao.Insert(TcInfo)
            End If

        Catch ex As Exception
            Dim Msg As String = $"CLS_TipoComprobanteDAO.VerifyDefaultCFDTypes(): {ex.Message}"
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Builds a WHERE clause only from the properties that differ from a freshly constructed
    ''' CLS_TipoComprobanteInfo, so properties left at their defaults act as "don't care". Matching
    ''' rows come back ordered by num_doc. The result is Nothing rather than an empty list when
    ''' nothing matches, and a null argument raises an exception.
    ''' </summary>
    Public Function FindBy(TipoComprobante As CLS_TipoComprobanteInfo) As List(Of CLS_TipoComprobanteInfo)

        Try

            Dim List As List(Of CLS_TipoComprobanteInfo) = Nothing

            If TipoComprobante IsNot Nothing Then

                Dim CompInfo As New CLS_TipoComprobanteInfo
                ' The clause always starts with the valid-row filter, so each added condition can
                ' simply begin with " and".
                Dim SqlWhr = New StringBuilder("num_doc > 0 ")

                With TipoComprobante

                    ' Direction is collapsed to two values: FacturasEmitidas becomes 0 and any
                    ' other non-default direction becomes 1. For example, RecibosEmitidos appends
                    ' " and CFDDirection = 1".
                    If .CFDDirection <> CompInfo.CFDDirection Then SqlWhr.Append(String.Format(" and {0} = {1}",
                                                                                              "CFDDirection",
                                                                                              IIf(.CFDDirection = eCFDDirection.FacturasEmitidas,
                                                                                                  0,
                                                                                                  1)))

                    ' The comparison against the default ignores case and surrounding spaces, but
                    ' the value written into SQL is untrimmed, with single quotes doubled.
                    If String.Compare(.Descripcion.Trim, CompInfo.Descripcion.Trim, True) <> 0 Then SqlWhr.Append(String.Format(" and {0} = '{1}'",
                                                                                                                                "TypeDescription",
                                                                                                                                .Descripcion.Replace("'", "''")))

                    ' A non-default Id adds an exact NUM_DOC condition; for example, Id = 7
                    ' appends " and NUM_DOC = 7".
                    If .Id <> CompInfo.Id Then SqlWhr.Append(String.Format(" and {0} = {1}",
                                                                           "NUM_DOC",
                                                                           .Id))

                    If String.Compare(.ReportName.Trim, CompInfo.ReportName.Trim, True) <> 0 Then SqlWhr.Append(String.Format(" and {0} = '{1}'",
                                                                                                                              "ReportName",
                                                                                                                              .ReportName.Replace("'", "''")))


                    If String.Compare(.ReportType.Trim, CompInfo.ReportType.Trim, True) <> 0 Then SqlWhr.Append(String.Format(" and {0} = '{1}'",
                                                                                                                              "ReportType",
                                                                                                                              .ReportType.Replace("'", "''")))


                    ' The enum is converted to its integer value, so the SQL compares numbers, not
                    ' names.
                    If .TipoCfd <> CompInfo.TipoCfd Then
                        Dim CFDType As String = CInt(.TipoCfd)
                        SqlWhr.Append(String.Format(" and {0} = {1}",
                                                    "CFDType",
                                                    CFDType))
                    End If

                    If .TipoOperacion <> CompInfo.TipoOperacion Then SqlWhr.Append(String.Format(" and {0} = {1}",
                                                                                                 "TipoOperacion",
                                                                                                 Convert.ToInt32(.TipoOperacion)))

                End With

                ' If the book has no header table name, no query runs and the method returns
                ' Nothing.
                Dim Header As String = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)

                If Not String.IsNullOrEmpty(Header) Then

                    Dim Tbl As DataTable = ExecuteDatatable(String.Format("select * from {0} where {1} order by num_doc", Header, SqlWhr.ToString), ConnectionString)

                    If Tbl IsNot Nothing AndAlso Tbl.Rows.Count > 0 Then

                        List = New List(Of CLS_TipoComprobanteInfo)

                        For Each Row As DataRow In Tbl.Rows
                            List.Add(GetTipoComprobante(Row))
                        Next

                    End If

                End If

            Else
                ' Raised inside the Try, so the caller receives it wrapped with the
                ' "CLS_TipoComprobanteDAO.FindBy:" prefix.
                Throw New Exception("No recibí el parámetros necesario para ejecutar esta función.")
            End If

            Return List

        Catch ex As Exception
            Dim Msg As String = $"CLS_TipoComprobanteDAO.FindBy: {ex.Message}"
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try

    End Function

    ''' <summary>
    ''' Schema step for the Report column, the column InsertReportLayout fills.
    ''' </summary>
    Public Sub AlterTableFieldReport()
        Try
            Dim HeaderTable As String = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(m_BookNamePrefix)
            ' Changes the column to text only when INFORMATION_SCHEMA reports it as nvarchar. On
            ' later runs the condition is false and the statement does nothing, so it can be
            ' called repeatedly.
            SqlHelper.ExecuteNonQuery(String.Format("if ((select top 1 data_type from INFORMATION_SCHEMA.COLUMNS where (table_name='{0}')and(column_name='{1}'))='nvarchar') begin      ALTER TABLE {0} ALTER COLUMN {1} text end", HeaderTable, "Report"), ConnectionString)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#End Region

End Class
End Namespace
