Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess
Imports System.Text
Imports LORVAVEX.PROCNASA.BackgroundTask
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.cfdv3_3

Namespace DataLayer
''' <summary>
''' Saves product tax rows (transfers and withholdings) in the table of the "gImpuestoProducto" book
''' and links them to invoice detail lines, resolving physical table names through CLS_MAESTRA. The
''' constructor picks up the global connection string and resolves the header table once. Insert and
''' Update map one CLS_ImpuestoProducto_Info into typed field lists. GuardaImpuestosDeLosProductos
''' reads each listed invoice's stored XML, finds the detail row of every concept, groups its taxes
''' and queues conditional INSERT blocks, which EjecutaInserciones runs in batches inside one
''' transaction that hands out folio numbers. CallBack must be set before that method runs, since it
''' fires events on every path; UpdateIdDetalle later fills IdDetalle = 0 rows by matching
''' ClaveGuidDet.
''' </summary>
Public Class CLS_ImpuestoProducto_DAL
#Region "Variables"

    ''' <summary>
    ''' Used to resolve table names and as the des_bloq key of the folio row in dbconf_bloq, so an
    ''' override changes both.
    ''' </summary>
    Public Overridable ReadOnly Property BookName As String
        Get
            Return m_BookName
        End Get
    End Property
    Public Const m_BookName As String = "gImpuestoProducto"
    ''' <summary>
    ''' Built in the constructor with the connection string as it was at that moment; setting
    ''' ConnectionString later does not change the one passed here.
    ''' </summary>
    Private MaestraDAL As eBOOK.DataLayer.CLS_MAESTRA
    ''' <summary>
    ''' Stays empty if the lookup fails in the constructor; Update retries the lookup, and
    ''' UpdateIdDetalle uses whatever value is here.
    ''' </summary>
    Private HeaderTableName As String = String.Empty

    Public Property ConnectionString As String
    ''' <summary>
    ''' GuardaImpuestosDeLosProductos calls FireEvent without a null check, including in Catch and
    ''' Finally, so this must be assigned first.
    ''' </summary>
    Public Property CallBack As CLS_BackgroundCallBack


#End Region

#Region "Constructors"

    Public Sub New()
        ' ConnectionString is still unset at this point in a new instance, so the global value is
        ' taken whenever the config exists and holds a non-empty string.
        If String.IsNullOrEmpty(ConnectionString) Then
            If Not [GLOBAL].CONFIG Is Nothing Then
                If Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                    ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
                End If
            End If
        End If

        MaestraDAL = New eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = ConnectionString}
        ' An empty result is tolerated here; Insert and Update try the lookup again.
        HeaderTableName = MaestraDAL.GetHeaderTableName(BookName)
    End Sub

#End Region

#Region "CRUD Methods"
    ''' <summary>
    ''' Returns 0 for a null argument, otherwise whatever InsertinBook returns; the insert is
    ''' addressed by book name, not by the resolved table name.
    ''' </summary>
    Public Function Insert(ImpuestoProducto As CLS_ImpuestoProducto_Info) As Integer
        Try


            Dim result As Integer
            If Not ImpuestoProducto Is Nothing Then

                ' Id is not sent, so the row key is assigned by the insert routine; ClaveGuidDet
                ' is what UpdateIdDetalle later joins on.
                Dim Fields As New List(Of CLS_FieldValues)
                With ImpuestoProducto

                    Fields.Add(New CLS_FieldValues("IdDetalle", .IdDetalle, eBOOK.DataLayer.ModEnums.FieldType.Int))
                    Fields.Add(New CLS_FieldValues("Importe", .Importe, eBOOK.DataLayer.ModEnums.FieldType.Money))
                    Fields.Add(New CLS_FieldValues("Impuesto", .Impuesto, eBOOK.DataLayer.ModEnums.FieldType.String))
                    Fields.Add(New CLS_FieldValues("Base", .Base, eBOOK.DataLayer.ModEnums.FieldType.Money))
                    Fields.Add(New CLS_FieldValues("TasaOCuota", .TasaOCuota, eBOOK.DataLayer.ModEnums.FieldType.Money))
                    Fields.Add(New CLS_FieldValues("Tipo", .Tipo, eBOOK.DataLayer.ModEnums.FieldType.String))
                    Fields.Add(New CLS_FieldValues("TipoFactor", .TipoFactor, eBOOK.DataLayer.ModEnums.FieldType.String))
                    Fields.Add(New CLS_FieldValues("ClaveGuidDet", .ClaveGuidDet, eBOOK.DataLayer.ModEnums.FieldType.String))

                End With
                If String.IsNullOrEmpty(HeaderTableName) Then
                    HeaderTableName = MaestraDAL.GetHeaderTableName(BookName)
                End If

                result = eBOOK.DataLayer.Functions.InsertinBook(BookName, Fields, Nothing, ConnectionString)
            Else
                result = 0
            End If

            Return result
        Catch ex As Exception
            ' Only the message is kept, prefixed with the method name; callers see a plain
            ' Exception.
            Throw New Exception(String.Format("Insert: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Same field set as Insert, written to the row whose key is ImpuestoProducto.Id; a null
    ''' argument returns 0 without touching the database.
    ''' </summary>
    Public Function Update(ImpuestoProducto As CLS_ImpuestoProducto_Info) As Integer
        Try
            Dim result As Integer

            If Not ImpuestoProducto Is Nothing Then
                Dim Fields As New List(Of CLS_FieldValues)

                With ImpuestoProducto
                    Fields.Add(New CLS_FieldValues("IdDetalle", .IdDetalle, eBOOK.DataLayer.ModEnums.FieldType.Int))
                    Fields.Add(New CLS_FieldValues("Importe", .Importe, eBOOK.DataLayer.ModEnums.FieldType.Money))
                    Fields.Add(New CLS_FieldValues("Impuesto", .Impuesto, eBOOK.DataLayer.ModEnums.FieldType.String))
                    Fields.Add(New CLS_FieldValues("Base", .Base, eBOOK.DataLayer.ModEnums.FieldType.Money))
                    Fields.Add(New CLS_FieldValues("TasaOCuota", .TasaOCuota, eBOOK.DataLayer.ModEnums.FieldType.Money))
                    Fields.Add(New CLS_FieldValues("Tipo", .Tipo, eBOOK.DataLayer.ModEnums.FieldType.String))
                    Fields.Add(New CLS_FieldValues("TipoFactor", .TipoFactor, eBOOK.DataLayer.ModEnums.FieldType.String))
                    Fields.Add(New CLS_FieldValues("ClaveGuidDet", .ClaveGuidDet, eBOOK.DataLayer.ModEnums.FieldType.String))

                End With

                If String.IsNullOrEmpty(HeaderTableName) Then
                    HeaderTableName = MaestraDAL.GetHeaderTableName(BookName)
                End If

                result = eBOOK.DataLayer.Functions.UpdateinBook(HeaderTableName, Fields, Nothing, ImpuestoProducto.Id, ConnectionString)
            Else
                result = 0
            End If

            Return result
        Catch ex As Exception
            Throw New Exception(String.Format("Update: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Each dt row must carry "uuid" and "NUM_DOC"; rows are processed in order and their INSERT
    ''' blocks are flushed in batches, so a failure partway leaves earlier batches committed.
    ''' </summary>
    Public Sub GuardaImpuestosDeLosProductos(ByVal dt As DataTable)
        Try
            CallBack.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "SHOWLOADING"})

            ' These locals shadow the class fields, so this run resolves names with the current
            ' ConnectionString and leaves the fields untouched.
            Dim MaestraDAL As New eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim HeaderTableName As String = MaestraDAL.GetHeaderTableName(BookName)
            Dim MaestraTableName As String = MaestraDAL.GetHeaderTableName("gMaestra")
            ' Throwing here lands in the Catch below, which reports ERROR (or CANCELLED) instead
            ' of FINISHED.
            If String.IsNullOrEmpty(HeaderTableName) Then
                Throw New Exception(String.Format("No se encontró el book: {0}", BookName))
            End If

            If Not dt Is Nothing Then
                If dt.Rows.Count > 0 Then
                    If dt.Columns.Contains("uuid") Then

                        ' Flush trace: count equals i until the first flush at i = 499, so the
                        ' first batch covers rows 0–499; count then restarts at 1, so later
                        ' batches hold 499 rows (500–998, 999–1497, …). A 3-row table flushes
                        ' once, at i = 2.
                        Dim limit As Integer = 500
                        Dim count As Integer = 0
                        Dim InsertString As New StringBuilder
                        For i As Integer = 0 To dt.Rows.Count - 1

                            Dim row = dt.Rows(i)
                            Dim uuid As String = row("uuid").ToString.Trim
                            ' Throws if NUM_DOC is missing or not convertible; the value is later
                            ' matched against the header's IdgMaestra.
                            Dim NumDoc As Integer = Convert.ToInt32(row("NUM_DOC"))
                            ' Single quotes in the UUID are doubled before being inlined; only
                            ' rows with num_doc > 0 qualify, and the first column of the first
                            ' match is taken.
                            Dim xmlObj As Object = SqlHelper.ExecuteScalar($"select Xml from {MaestraTableName} where UUID = '{Replace(uuid, "'", "''")}' and num_doc > 0", ConnectionString)
                            Dim xmlStr As String = ""
                            If Not xmlObj Is Nothing Then
                                xmlStr = xmlObj.ToString.Trim
                            End If

                            ' A row without stored XML adds nothing to the batch but still counts
                            ' toward the flush limit and the progress events.
                            If Not String.IsNullOrEmpty(xmlStr) Then
                                Dim comprobanteObj = Comprobante.Deserialize(xmlStr)

                                If Not comprobanteObj Is Nothing Then
                                    If Not comprobanteObj.Conceptos Is Nothing Then
                                        If comprobanteObj.Conceptos.Count > 0 Then

                                            For Each concepto In comprobanteObj.Conceptos

                                                If Not concepto.Impuestos Is Nothing Then
                                                    If Not concepto.Impuestos.Traslados Is Nothing OrElse Not concepto.Impuestos.Retenciones Is Nothing Then
                                                        ' A concept is processed only if it has at least one
                                                        ' transfer or withholding in a non-empty list.
                                                        If (Not concepto.Impuestos.Traslados Is Nothing AndAlso concepto.Impuestos.Traslados.Count > 0) OrElse (Not concepto.Impuestos.Retenciones Is Nothing AndAlso concepto.Impuestos.Retenciones.Count > 0) Then

                                                            'obtiene det y iddetalle
                                                            Dim gComprobanteENCTN = MaestraDAL.GetHeaderTableName("gComprobanteENC")
                                                            ' Detail rows of the invoice header book, joined to
                                                            ' headers below to locate this concept's line.
                                                            Dim gComprobanteDetTN = MaestraDAL.GetDetailTableName("gComprobanteENC")
                                                            ' Matches on the invoice's IdgMaestra plus
                                                            ' NoIdentificacion (an empty one is replaced by "Sin
                                                            ' clasificar") and Descripcion; the conditions on
                                                            ' Enc keep only details that have a matching header,
                                                            ' and when several details match only the first
                                                            ' iddet returned is used.
                                                            Dim ObjiddetDetalle As Object = SqlHelper.ExecuteScalar($"select Det.iddet from {gComprobanteDetTN} Det left outer join {gComprobanteENCTN} Enc on (Enc.Num_Doc = Det.Num_doc) where Enc.IdgMaestra = {NumDoc} and Det.noIdentificacion = '{Replace(CStr(IIf(Not String.IsNullOrEmpty(concepto.NoIdentificacion), concepto.NoIdentificacion, "Sin clasificar")), "'", "''")}' and Det.Descripcion = '{Replace(concepto.Descripcion, "'", "''")}' and enc.num_doc > 0", ConnectionString)

                                                            'inserta los datos en impuestos
                                                            Dim iddetalle As Integer = 0
                                                            If Not ObjiddetDetalle Is Nothing Then iddetalle = Convert.ToInt32(ObjiddetDetalle)

                                                            ' With no matching detail line the concept's taxes
                                                            ' are dropped without any event.
                                                            If iddetalle > 0 Then
                                                                ' Grouping happens per concept only; two concepts
                                                                ' that resolve to the same iddet build separate
                                                                ' lists, and the database check below then keeps
                                                                ' only the first.
                                                                Dim ImpuestoProductoList As New List(Of CLS_ImpuestoProducto_Info)

                                                                If Not concepto.Impuestos.Traslados Is Nothing AndAlso concepto.Impuestos.Traslados.Count > 0 Then
                                                                    For Each traslado In concepto.Impuestos.Traslados
                                                                        'validar si las llaves estan contenidas 
                                                                        'Sumar importe si las llaves estan contenidas 
                                                                        'Insertar si las llaves no existen
                                                                        Dim ImpuestoProductoObj = ImpuestoProductoList.Find(Function(x) x.IdDetalle = iddetalle AndAlso String.Compare(x.Impuesto, traslado.Impuesto.ToString, True) = 0 AndAlso x.TasaOCuota = traslado.TasaOCuota AndAlso String.Compare(x.Tipo, "Traslado", True) = 0 AndAlso String.Compare(x.TipoFactor, traslado.TipoFactor.ToString, True) = 0)
                                                                        ' Key is IdDetalle, Impuesto, TasaOCuota, Tipo and
                                                                        ' TipoFactor, with text compared case-insensitively.
                                                                        ' Example: two transfers of the same tax at rate
                                                                        ' 0.16 with importes 10 and 6 become one entry with
                                                                        ' Importe 16.
                                                                        If ImpuestoProductoObj Is Nothing Then
                                                                            ImpuestoProductoList.Add(New CLS_ImpuestoProducto_Info With {.Base = traslado.Base, .IdDetalle = iddetalle, .Importe = traslado.Importe, .Impuesto = traslado.Impuesto.ToString, .TasaOCuota = traslado.TasaOCuota, .Tipo = "Traslado", .TipoFactor = traslado.TipoFactor.ToString})
                                                                        Else
                                                                            ' Only Importe accumulates; Base keeps the value of
                                                                            ' the first transfer in the group.
                                                                            ImpuestoProductoObj.Importe += traslado.Importe
                                                                        End If

                                                                    Next
                                                                End If

                                                                If Not concepto.Impuestos.Retenciones Is Nothing AndAlso concepto.Impuestos.Retenciones.Count > 0 Then
                                                                    For Each retencione In concepto.Impuestos.Retenciones
                                                                        ' Same grouping as for transfers, but tagged
                                                                        ' "Retención", so a transfer and a withholding of
                                                                        ' the same tax stay separate.
                                                                        Dim ImpuestoProductoObj = ImpuestoProductoList.Find(Function(x) x.IdDetalle = iddetalle AndAlso String.Compare(x.Impuesto, retencione.Impuesto.ToString, True) = 0 AndAlso x.TasaOCuota = retencione.TasaOCuota AndAlso String.Compare(x.Tipo, "Retención", True) = 0 AndAlso String.Compare(x.TipoFactor, retencione.TipoFactor.ToString, True) = 0)
                                                                        If ImpuestoProductoObj Is Nothing Then
                                                                            ImpuestoProductoList.Add(New CLS_ImpuestoProducto_Info With {.Base = retencione.Base, .IdDetalle = iddetalle, .Importe = retencione.Importe, .Impuesto = retencione.Impuesto.ToString, .TasaOCuota = retencione.TasaOCuota, .Tipo = "Retención", .TipoFactor = retencione.TipoFactor.ToString})
                                                                        Else
                                                                            ImpuestoProductoObj.Importe += retencione.Importe
                                                                        End If
                                                                    Next
                                                                End If

                                                                If ImpuestoProductoList.Count > 0 Then

                                                                    For Each obj In ImpuestoProductoList
                                                                        Dim InsertQuery As New StringBuilder
                                                                        ' The existence check omits TasaOCuota, so an entry
                                                                        ' differing from an earlier one only by rate is
                                                                        ' skipped, since the earlier block in the same
                                                                        ' script has already inserted its row; rerunning the
                                                                        ' process inserts nothing new for rows already
                                                                        ' present.
                                                                        InsertQuery.AppendLine($"if not exists(select num_doc from {HeaderTableName} where IdDetalle = {obj.IdDetalle} and Tipo = '{obj.Tipo}' and Impuesto = '{obj.Impuesto}' and TipoFactor = '{obj.TipoFactor}')")
                                                                        InsertQuery.AppendLine("begin")
                                                                        InsertQuery.AppendLine($"   insert into {HeaderTableName}(Num_Doc, IdDetalle, Tipo, Impuesto, TipoFactor, TasaOCuota, Base, Importe)")
                                                                        ' Num_Doc comes from @NextFolio, which
                                                                        ' EjecutaInserciones declares, so this text is only
                                                                        ' valid inside that wrapper.
                                                                        InsertQuery.AppendLine($"   values(@NextFolio, {obj.IdDetalle}, '{obj.Tipo}', '{obj.Impuesto}', '{obj.TipoFactor}', {obj.TasaOCuota}, {obj.Base}, {obj.Importe});")
                                                                        ' The folio advances only when a row is actually
                                                                        ' inserted, so skipped entries consume no number.
                                                                        InsertQuery.AppendLine("   set @NextFolio = @NextFolio + 1;")
                                                                        InsertQuery.AppendLine("end")

                                                                        ' Blocks accumulate across XML rows until the next
                                                                        ' flush.
                                                                        InsertString.AppendLine(InsertQuery.ToString)
                                                                    Next
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                            End If

                            ' Flushes when the batch is full or on the last row, whether or not
                            ' the batch holds any blocks.
                            If count = limit - 1 OrElse i = dt.Rows.Count - 1 Then  'ejecuta 
                                CallBack.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "MESSAGE", .StrValue = "Ejecutando Insersiones..."})

                                EjecutaInserciones(InsertString) 'EJECUTA 
                                ' Fresh builder so committed blocks are not sent again.
                                InsertString = New StringBuilder
                                count = 0
                            End If
                            count += 1


                            ' Sent for every row, including rows whose XML or details were not
                            ' found.
                            CallBack.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "UPDATEROW", .BoolValue = True, .Obj = (row)})
                            ' IntValue is the zero-based row index, so the last event reports
                            ' Rows.Count - 1.
                            CallBack.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "PROGRESS", .IntValue = i})

                        Next

                    End If
                End If
            End If
            ' Also reached directly when dt is null, empty or lacks the "uuid" column.
            CallBack.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "FINISHED"})
        Catch ex As Exception
            CLS_FileAccess.WriteTextFile("Ramiro.txt", ex.Message)

            ' With a cancel pending, any exception is reported as CANCELLED rather than ERROR.
            If CallBack.CancellationPending Then
                CallBack.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "CANCELLED"})
            Else
                CallBack.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "ERROR", .MssgDet = $"ProcessData: {ex.Message}"})
            End If
        Finally
            ' Always fired, pairing with SHOWLOADING at the start even when an error occurred.
            CallBack.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "HIDELOADING"})
        End Try
    End Sub

    ''' <summary>
    ''' Wraps the queued blocks in one T-SQL batch: read the folio, run the blocks, write the folio
    ''' back, all in one transaction that rolls back as a whole on any error.
    ''' </summary>
    Private Sub EjecutaInserciones(ByVal InsertScript As StringBuilder)
        Try
            Dim sentence As StringBuilder
            sentence = New StringBuilder

            sentence.AppendLine("begin tran ")
            sentence.AppendLine("begin try ")

            sentence.AppendLine("declare @NextFolio int;")
            ' UPDLOCK holds the folio row until commit, so concurrent runs cannot hand out the
            ' same numbers; if no active row matches, @NextFolio stays NULL.
            sentence.AppendLine($"select @NextFolio = fol_act from dbconf_bloq with (updlock) where des_bloq = '{BookName}' and estatus = 'A';")

            ' An empty script still runs the read and write-back of the folio.
            If Not String.IsNullOrEmpty(InsertScript.ToString) Then
                sentence.AppendLine(InsertScript.ToString)
            End If
            ' Stores the next free number. Example: fol_act 100 and three inserted rows give
            ' Num_Doc 100, 101 and 102, and fol_act becomes 103.
            sentence.AppendLine($"update dbconf_bloq set fol_act = @NextFolio where des_bloq = '{BookName}' and estatus = 'A';")

            sentence.AppendLine("commit tran; ")
            sentence.AppendLine("end try ")
            ' Rolls back and re-raises the server message at severity 16, which reaches the client
            ' as an error from ExecuteNonQuery and is rewrapped below.
            sentence.AppendLine("begin catch ")
            sentence.AppendLine("rollback tran; ")
            sentence.AppendLine("declare @ErrorMessage nvarchar(4000); ")
            sentence.AppendLine("set @ErrorMessage = ERROR_MESSAGE(); ")
            sentence.AppendLine("raiserror('%s', 16, 1, @ErrorMessage); ")
            sentence.AppendLine("end catch ")


            If Not String.IsNullOrEmpty(sentence.ToString) Then
                Call SqlHelper.ExecuteNonQuery(sentence.ToString, ConnectionString, 999)
            End If

        Catch ex As Exception
            Throw New Exception(String.Format("EjecutaInserciones: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Lists Num_Doc and UUID of the gMaestra rows for a year, month and origin; the month number
    ''' is turned into its Spanish name to match the stored Mes value.
    ''' </summary>
    Public Function GetXMLs(ByVal Year As Integer, ByVal Month As String, ByVal Origin As String) As DataTable
        Try
            ' This CLS_MAESTRA is created without a connection string being set, unlike the one in
            ' the constructor.
            Dim MaestraTableName As String = New eBOOK.DataLayer.CLS_MAESTRA().GetHeaderTableName("gMaestra")
            Dim sentence As New StringBuilder

            sentence.Append(String.Format("SELECT {0},{1} ", "Num_Doc", "UUID"))
            sentence.Append(String.Format("FROM {0} ", MaestraTableName))
            ' Origin has its quotes doubled; Year is inlined as a number.
            sentence.Append(String.Format("WHERE {0} = {1} AND {2} = '{3}' AND {4} = '{5}'", "Anio", Year, "Mes", GetMonth(Month), "Origen", Replace(Origin, "'", "''")))

            Return SqlHelper.ExecuteDatatable(sentence.ToString, ConnectionString, 999)
        Catch ex As Exception
            Throw New Exception(String.Format("GetXML: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Month is text used in arithmetic, so "3" gives index 2 and returns "Marzo"; "0", "13" or
    ''' non-numeric text throws and is wrapped with the method name.
    ''' </summary>
    Public Function GetMonth(ByVal Month As String)
        Try
            Dim meses = {"Enero", "Febrero", "Marzo", "Abril", "Mayo", "Junio", "Julio", "Agosto", "Septiembre", "Octubre", "Noviembre", "Diciembre"}
            Return meses(Month - 1)
        Catch ex As Exception
            Throw New Exception(String.Format("GetMonth: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Runs inside the caller's transaction and uses the HeaderTableName resolved at construction,
    ''' so that lookup must have succeeded.
    ''' </summary>
    Public Sub UpdateIdDetalle(ByVal gComprobanteDetTableName As String, ByRef transacConnection As SqlClient.SqlTransaction)
        Try
            Dim Sentence As New StringBuilder
            ' Only rows still at IdDetalle = 0 are touched, so rows already linked are never
            ' overwritten.
            Sentence.AppendLine($"UPDATE P SET P.IDDETALLE = C.IDDET FROM {HeaderTableName} P")
            ' Both sides are collated to the database default so keys stored under different
            ' collations can still be compared.
            Sentence.AppendLine($"INNER JOIN {gComprobanteDetTableName} C ON P.CLAVEGUIDDET COLLATE DATABASE_DEFAULT =  C.CLAVEGUIDDET COLLATE DATABASE_DEFAULT")
            Sentence.AppendLine("WHERE P.IDDETALLE = 0")
            Sentence.AppendLine("")

            SqlHelper.ExecuteDatatable(Sentence.ToString, transacConnection)
        Catch ex As Exception
            Throw New Exception($"CLS_ImpuestoProductoDAL.UpdateIdDetalle: {ex.Message}")
        End Try
    End Sub

#End Region

End Class
End Namespace
