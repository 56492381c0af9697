' Moves records of the gAduana_DatosGenerales book between a SQL table and CLS_DatosGenerales_Info
' entities. The constructor takes the connection string and the header table name from global
' configuration. The read methods query that header table with plain SQL and map each DataRow
' field by field. Insert and Update instead build a list of column, value and type entries and
' hand it to the eBOOK book functions under the book name. Rows count as live only while NUM_DOC
' is positive: every read filters on NUM_DOC > 0, and Delete negates NUM_DOC instead of removing
' the row. Every method except Delete logs a failure to the console and rethrows it as a new
' Exception whose message is prefixed with the class and method name.
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.DIOT

Namespace DataLayer.DIOT

    Public Class CLS_DatosGenerales_DAL
        ''' <summary>
        ''' Book identifier used in two ways: it is passed to the eBOOK insert and update functions,
        ''' and it is given to CLS_MAESTRA to look up the physical header table. It also serves as
        ''' the fallback table name.
        ''' </summary>
        Public Const BookName As String = "gAduana_DatosGenerales"
        ''' <summary>
        ''' Table named in every SQL statement here, meaning the reads and Delete. It starts equal
        ''' to BookName and is replaced only in the constructor, and only when configuration
        ''' supplies a connection string.
        ''' </summary>
        Public HeaderTableName As String = BookName

        Private m_ConnectionString As String
        ''' <summary>
        ''' Can be set after construction to point at another database. Setting it does not
        ''' recompute HeaderTableName, which keeps whatever the constructor resolved.
        ''' </summary>
        Public Property ConnectionString As String
            Get
                Return m_ConnectionString
            End Get
            Set(value As String)
                m_ConnectionString = value
            End Set
        End Property

        Public Sub New()
            ' Both the config object and its SystemConnectionString must be present. If either is
            ' missing, nothing is assigned, ConnectionString stays Nothing and HeaderTableName
            ' stays BookName.
            If Not PROCNASA.GLOBAL.CONFIG Is Nothing AndAlso Not String.IsNullOrEmpty(PROCNASA.GLOBAL.CONFIG.SystemConnectionString) Then
                ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString
                ' The header table lookup through CLS_MAESTRA runs only here, so the resolved name
                ' is fixed for the life of the instance.
                Dim Maestra As New MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
                HeaderTableName = Maestra.GetHeaderTableName(BookName)
            End If
        End Sub

        ''' <summary>
        ''' Returns all live rows (NUM_DOC &gt; 0) of the header table. An empty result yields
        ''' Nothing rather than an empty DataTable, so callers must test for Nothing before reading
        ''' Rows.
        ''' </summary>
        Public Function GetEntityObject() As System.Data.DataTable
            Try
                ' HeaderTableName is placed into the SQL text by String.Format, so it must be a
                ' table name the target database accepts as written.
                Dim dtTable As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE NUM_DOC > 0", HeaderTableName), ConnectionString)
                If dtTable IsNot Nothing AndAlso dtTable.Rows.Count > 0 Then
                    Return dtTable
                End If
                Return Nothing

            Catch ex As Exception
                ' The new exception carries only the prefixed text, such as
                ' "CLS_DatosGenerales_DAL.GetEntityObject: <original message>". The original
                ' exception type and stack trace are not attached to it.
                Dim Err As String = String.Format("CLS_DatosGenerales_DAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(Err)
                Throw New Exception(Err)
            End Try
        End Function

        ''' <summary>
        ''' Maps one DataRow onto a new entity, column by column. Columns holding DBNull are
        ''' skipped, which leaves that property at the value a fresh CLS_DatosGenerales_Info has.
        ''' Every named column must exist in the row's table: a missing one makes the DataRow
        ''' indexer throw, and that error is rewrapped below like any other failure.
        ''' </summary>
        Public Function GetEntityObject(Row As System.Data.DataRow) As CLS_DatosGenerales_Info
            Try
                ' This is raised inside the Try, so the caller receives it with the prefix added:
                ' "CLS_DatosGenerales_DAL.GetEntityObject: No recibí los datos para llenar el
                ' objeto entidad."
                If Row Is Nothing Then
                    Throw New Exception("No recibí los datos para llenar el objeto entidad.")
                End If

                Dim Entity As New CLS_DatosGenerales_Info
                If Row IsNot Nothing Then
                    With Entity
                        If Not IsDBNull(Row("Clave")) Then .Clave = Row("Clave")
                        If Not IsDBNull(Row("PatenteAduanal")) Then .PatenteAduanal = Row("PatenteAduanal")
                        If Not IsDBNull(Row("NumeroPedimento")) Then .NumeroPedimento = Row("NumeroPedimento")
                        If Not IsDBNull(Row("SeccionAduanera")) Then .SeccionAduanera = Row("SeccionAduanera")
                        If Not IsDBNull(Row("ClaveTipoOperacion")) Then .ClaveTipoOperacion = Row("ClaveTipoOperacion")
                        If Not IsDBNull(Row("ClaveDocumento")) Then .ClaveDocumento = Row("ClaveDocumento")
                        If Not IsDBNull(Row("SecciónAduaneraEntrada")) Then .SecciónAduaneraEntrada = Row("SecciónAduaneraEntrada")
                        If Not IsDBNull(Row("CURPContribuyente")) Then .CURPContribuyente = Row("CURPContribuyente")
                        If Not IsDBNull(Row("RFC")) Then .RFC = Row("RFC")
                        If Not IsDBNull(Row("CURPAgenteAduanal")) Then .CURPAgenteAduanal = Row("CURPAgenteAduanal")
                        If Not IsDBNull(Row("TipoCambio")) Then .TipoCambio = Row("TipoCambio")
                        If Not IsDBNull(Row("TotalFletes")) Then .TotalFletes = Row("TotalFletes")
                        If Not IsDBNull(Row("TotalSeguros")) Then .TotalSeguros = Row("TotalSeguros")
                        If Not IsDBNull(Row("TotalEmbalajes")) Then .TotalEmbalajes = Row("TotalEmbalajes")
                        If Not IsDBNull(Row("TotalOtrosIncrementales")) Then .TotalOtrosIncrementales = Row("TotalOtrosIncrementales")
                        If Not IsDBNull(Row("TotalOtrosDeducibles")) Then .TotalOtrosDeducibles = Row("TotalOtrosDeducibles")
                        If Not IsDBNull(Row("PesoBrutoMercancia")) Then .PesoBrutoMercancia = Row("PesoBrutoMercancia")
                        If Not IsDBNull(Row("ClaveMedioTransporteSalida")) Then .ClaveMedioTransporteSalida = Row("ClaveMedioTransporteSalida")
                        ' This column name ends with a space. Insert and Update use the same
                        ' spelling, and all three places must stay identical to reach the same
                        ' column.
                        If Not IsDBNull(Row("ClaveMedioTransporteArribo ")) Then .ClaveMedioTransporteArribo = Row("ClaveMedioTransporteArribo ")
                        If Not IsDBNull(Row("ClaveMedioTransporteEntradaSalidaPaís")) Then .ClaveMedioTransporteEntradaSalidaPaís = Row("ClaveMedioTransporteEntradaSalidaPaís")
                        If Not IsDBNull(Row("ClaveDestinoMercancía")) Then .ClaveDestinoMercancía = Row("ClaveDestinoMercancía")
                        If Not IsDBNull(Row("NombreContribuyente")) Then .NombreContribuyente = Row("NombreContribuyente")
                        If Not IsDBNull(Row("CalleDomicilioContribuyente")) Then .CalleDomicilioContribuyente = Row("CalleDomicilioContribuyente")
                        If Not IsDBNull(Row("NoInteriorDomicilioContribuyente")) Then .NoInteriorDomicilioContribuyente = Row("NoInteriorDomicilioContribuyente")
                        If Not IsDBNull(Row("NoExteriorDomicilioContribuyente")) Then .NoExteriorDomicilioContribuyente = Row("NoExteriorDomicilioContribuyente")
                        If Not IsDBNull(Row("CódigoPostalContribuyente")) Then .CódigoPostalContribuyente = Row("CódigoPostalContribuyente")
                        ' Like ClaveMedioTransporteArribo, this column name carries a trailing
                        ' space that Insert and Update repeat.
                        If Not IsDBNull(Row("MunicipioCiudadContribuyente ")) Then .MunicipioCiudadContribuyente = Row("MunicipioCiudadContribuyente ")
                        If Not IsDBNull(Row("ClaveEntidadFederativaContribuyente")) Then .ClaveEntidadFederativaContribuyente = Row("ClaveEntidadFederativaContribuyente")
                        If Not IsDBNull(Row("ClavePaísContribuyente")) Then .ClavePaísContribuyente = Row("ClavePaísContribuyente")
                        If Not IsDBNull(Row("ClaveTipoPedimento")) Then .ClaveTipoPedimento = Row("ClaveTipoPedimento")
                        If Not IsDBNull(Row("FechaRecepcionPedimento")) Then .FechaRecepcionPedimento = Row("FechaRecepcionPedimento")
                        If Not IsDBNull(Row("FechaPagoReal")) Then .FechaPagoReal = Row("FechaPagoReal")
                    End With
                End If
                Return Entity
            Catch ex As Exception
                Dim Err As String = String.Format("CLS_DatosGenerales_DAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(Err)
                Throw New Exception(Err)
            End Try
        End Function

        ''' <summary>
        ''' Looks up one record by its NUM_DOC. The extra NUM_DOC &gt; 0 condition means an Id of
        ''' zero or below never matches. For example, after Delete(15) the row holds -15, and
        ''' neither GetEntityObject(15) nor GetEntityObject(-15) finds it.
        ''' </summary>
        Public Function GetEntityObject(ByVal Id As Integer) As CLS_DatosGenerales_Info
            Try
                Dim dtDatosGenerales As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE NUM_DOC = {1} AND NUM_DOC > 0", HeaderTableName, Id), ConnectionString)

                ' When no row matches, this unfilled entity is returned. A missing record
                ' therefore yields an empty entity rather than Nothing, unlike the parameterless
                ' overload.
                Dim entity As New CLS_DatosGenerales_Info
                If dtDatosGenerales IsNot Nothing AndAlso dtDatosGenerales.Rows.Count > 0 Then
                    ' Only the first row is mapped. If several rows share the NUM_DOC, the rest
                    ' are ignored.
                    entity = GetEntityObject(dtDatosGenerales.Rows(0))
                End If
                Return entity

            Catch ex As Exception
                Dim Err As String = String.Format("CLS_DatosGenerales_DAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(Err)
                Throw New Exception(Err)
            End Try
        End Function

        ''' <summary>
        ''' Writes a new record through InsertinBook under BookName, not HeaderTableName, and
        ''' returns the Integer that function reports.
        ''' </summary>
        Public Function Insert(DatosGeneralesInfo As CLS_DatosGenerales_Info) As Integer
            Try
                If DatosGeneralesInfo IsNot Nothing Then
                    ' Each entry pairs a column name with the entity's value and the FieldType
                    ' sent for it. This list matches Update's entry for entry, so a column added
                    ' here must also be added there and to the row mapping in
                    ' GetEntityObject(Row).
                    Dim Fields As New List(Of CLS_FieldValues)

                    With DatosGeneralesInfo
                        ' The first four columns go as STRING_FIELD. Amounts and codes such as
                        ' ClaveTipoOperacion go as NUMERIC_FIELD. Text such as ClaveDocumento and
                        ' the address parts go as MEMO_FIELD, and the two Fecha columns go as
                        ' DATE_FIELD.
                        Fields.Add(New CLS_FieldValues("Clave", .Clave, FieldType.STRING_FIELD))
                        Fields.Add(New CLS_FieldValues("PatenteAduanal", .PatenteAduanal, FieldType.STRING_FIELD))
                        Fields.Add(New CLS_FieldValues("NumeroPedimento", .NumeroPedimento, FieldType.STRING_FIELD))
                        Fields.Add(New CLS_FieldValues("SeccionAduanera", .SeccionAduanera, FieldType.STRING_FIELD))
                        Fields.Add(New CLS_FieldValues("ClaveTipoOperacion", .ClaveTipoOperacion, FieldType.NUMERIC_FIELD))
                        Fields.Add(New CLS_FieldValues("ClaveDocumento", .ClaveDocumento, FieldType.MEMO_FIELD))
                        Fields.Add(New CLS_FieldValues("SecciónAduaneraEntrada", .SecciónAduaneraEntrada, FieldType.NUMERIC_FIELD))
                        Fields.Add(New CLS_FieldValues("CURPContribuyente", .CURPContribuyente, FieldType.MEMO_FIELD))
                        Fields.Add(New CLS_FieldValues("RFC", .RFC, FieldType.MEMO_FIELD))
                        Fields.Add(New CLS_FieldValues("CURPAgenteAduanal", .CURPAgenteAduanal, FieldType.MEMO_FIELD))
                        Fields.Add(New CLS_FieldValues("TipoCambio", .TipoCambio, FieldType.NUMERIC_FIELD))
                        Fields.Add(New CLS_FieldValues("TotalFletes", .TotalFletes, FieldType.NUMERIC_FIELD))
                        Fields.Add(New CLS_FieldValues("TotalSeguros", .TotalSeguros, FieldType.NUMERIC_FIELD))
                        Fields.Add(New CLS_FieldValues("TotalEmbalajes", .TotalEmbalajes, FieldType.NUMERIC_FIELD))
                        Fields.Add(New CLS_FieldValues("TotalOtrosIncrementales", .TotalOtrosIncrementales, FieldType.NUMERIC_FIELD))
                        Fields.Add(New CLS_FieldValues("TotalOtrosDeducibles", .TotalOtrosDeducibles, FieldType.NUMERIC_FIELD))
                        Fields.Add(New CLS_FieldValues("PesoBrutoMercancia", .PesoBrutoMercancia, FieldType.NUMERIC_FIELD))
                        Fields.Add(New CLS_FieldValues("ClaveMedioTransporteSalida", .ClaveMedioTransporteSalida, FieldType.NUMERIC_FIELD))
                        Fields.Add(New CLS_FieldValues("ClaveMedioTransporteArribo ", .ClaveMedioTransporteArribo, FieldType.NUMERIC_FIELD))
                        Fields.Add(New CLS_FieldValues("ClaveMedioTransporteEntradaSalidaPaís", .ClaveMedioTransporteEntradaSalidaPaís, FieldType.NUMERIC_FIELD))
                        Fields.Add(New CLS_FieldValues("ClaveDestinoMercancía", .ClaveDestinoMercancía, FieldType.NUMERIC_FIELD))
                        Fields.Add(New CLS_FieldValues("NombreContribuyente", .NombreContribuyente, FieldType.MEMO_FIELD))
                        Fields.Add(New CLS_FieldValues("CalleDomicilioContribuyente", .CalleDomicilioContribuyente, FieldType.MEMO_FIELD))
                        Fields.Add(New CLS_FieldValues("NoInteriorDomicilioContribuyente", .NoInteriorDomicilioContribuyente, FieldType.MEMO_FIELD))
                        Fields.Add(New CLS_FieldValues("NoExteriorDomicilioContribuyente", .NoExteriorDomicilioContribuyente, FieldType.MEMO_FIELD))
                        Fields.Add(New CLS_FieldValues("CódigoPostalContribuyente", .CódigoPostalContribuyente, FieldType.MEMO_FIELD))
                        Fields.Add(New CLS_FieldValues("MunicipioCiudadContribuyente ", .MunicipioCiudadContribuyente, FieldType.MEMO_FIELD))
                        Fields.Add(New CLS_FieldValues("ClaveEntidadFederativaContribuyente", .ClaveEntidadFederativaContribuyente, FieldType.MEMO_FIELD))
                        Fields.Add(New CLS_FieldValues("ClavePaísContribuyente", .ClavePaísContribuyente, FieldType.MEMO_FIELD))
                        Fields.Add(New CLS_FieldValues("ClaveTipoPedimento", .ClaveTipoPedimento, FieldType.MEMO_FIELD))
                        Fields.Add(New CLS_FieldValues("FechaRecepcionPedimento", .FechaRecepcionPedimento, FieldType.DATE_FIELD))
                        Fields.Add(New CLS_FieldValues("FechaPagoReal", .FechaPagoReal, FieldType.DATE_FIELD))
                    End With

                    Return MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(BookName, Fields, Nothing, ConnectionString)
                End If
                ' Reached only when the argument is Nothing. It is raised inside the Try, so the
                ' caller sees "CLS_DatosGenerales_DAL.Insert: No recibí el parámetro correcto."
                Throw New Exception("No recibí el parámetro correcto.")
            Catch ex As Exception
                Dim Err As String = String.Format("CLS_DatosGenerales_DAL.Insert: {0}", ex.Message)
                Console.WriteLine(Err)
                Throw New Exception(Err)
            End Try
        End Function

        ''' <summary>
        ''' Rewrites an existing record with every column from the entity, not only the changed
        ''' ones, through UpdateinBook under BookName. The record is chosen by
        ''' DatosGeneralesInfo.Id, which must identify the stored record before the call.
        ''' </summary>
        Public Function Update(DatosGeneralesInfo As CLS_DatosGenerales_Info) As Integer
            Try
                If DatosGeneralesInfo IsNot Nothing Then

                    ' Same entries, names and types as in Insert. Keeping both lists in step lets
                    ' a record written by Insert be overwritten column for column here.
                    Dim Fields As New List(Of CLS_FieldValues)

                    With DatosGeneralesInfo
                        Fields.Add(New CLS_FieldValues("Clave", .Clave, FieldType.STRING_FIELD))
                        Fields.Add(New CLS_FieldValues("PatenteAduanal", .PatenteAduanal, FieldType.STRING_FIELD))
                        Fields.Add(New CLS_FieldValues("NumeroPedimento", .NumeroPedimento, FieldType.STRING_FIELD))
                        Fields.Add(New CLS_FieldValues("SeccionAduanera", .SeccionAduanera, FieldType.STRING_FIELD))
                        Fields.Add(New CLS_FieldValues("ClaveTipoOperacion", .ClaveTipoOperacion, FieldType.NUMERIC_FIELD))
                        Fields.Add(New CLS_FieldValues("ClaveDocumento", .ClaveDocumento, FieldType.MEMO_FIELD))
                        Fields.Add(New CLS_FieldValues("SecciónAduaneraEntrada", .SecciónAduaneraEntrada, FieldType.NUMERIC_FIELD))
                        Fields.Add(New CLS_FieldValues("CURPContribuyente", .CURPContribuyente, FieldType.MEMO_FIELD))
                        Fields.Add(New CLS_FieldValues("RFC", .RFC, FieldType.MEMO_FIELD))
                        Fields.Add(New CLS_FieldValues("CURPAgenteAduanal", .CURPAgenteAduanal, FieldType.MEMO_FIELD))
                        Fields.Add(New CLS_FieldValues("TipoCambio", .TipoCambio, FieldType.NUMERIC_FIELD))
                        Fields.Add(New CLS_FieldValues("TotalFletes", .TotalFletes, FieldType.NUMERIC_FIELD))
                        Fields.Add(New CLS_FieldValues("TotalSeguros", .TotalSeguros, FieldType.NUMERIC_FIELD))
                        Fields.Add(New CLS_FieldValues("TotalEmbalajes", .TotalEmbalajes, FieldType.NUMERIC_FIELD))
                        Fields.Add(New CLS_FieldValues("TotalOtrosIncrementales", .TotalOtrosIncrementales, FieldType.NUMERIC_FIELD))
                        Fields.Add(New CLS_FieldValues("TotalOtrosDeducibles", .TotalOtrosDeducibles, FieldType.NUMERIC_FIELD))
                        Fields.Add(New CLS_FieldValues("PesoBrutoMercancia", .PesoBrutoMercancia, FieldType.NUMERIC_FIELD))
                        Fields.Add(New CLS_FieldValues("ClaveMedioTransporteSalida", .ClaveMedioTransporteSalida, FieldType.NUMERIC_FIELD))
                        Fields.Add(New CLS_FieldValues("ClaveMedioTransporteArribo ", .ClaveMedioTransporteArribo, FieldType.NUMERIC_FIELD))
                        Fields.Add(New CLS_FieldValues("ClaveMedioTransporteEntradaSalidaPaís", .ClaveMedioTransporteEntradaSalidaPaís, FieldType.NUMERIC_FIELD))
                        Fields.Add(New CLS_FieldValues("ClaveDestinoMercancía", .ClaveDestinoMercancía, FieldType.NUMERIC_FIELD))
                        Fields.Add(New CLS_FieldValues("NombreContribuyente", .NombreContribuyente, FieldType.MEMO_FIELD))
                        Fields.Add(New CLS_FieldValues("CalleDomicilioContribuyente", .CalleDomicilioContribuyente, FieldType.MEMO_FIELD))
                        Fields.Add(New CLS_FieldValues("NoInteriorDomicilioContribuyente", .NoInteriorDomicilioContribuyente, FieldType.MEMO_FIELD))
                        Fields.Add(New CLS_FieldValues("NoExteriorDomicilioContribuyente", .NoExteriorDomicilioContribuyente, FieldType.MEMO_FIELD))
                        Fields.Add(New CLS_FieldValues("CódigoPostalContribuyente", .CódigoPostalContribuyente, FieldType.MEMO_FIELD))
                        Fields.Add(New CLS_FieldValues("MunicipioCiudadContribuyente ", .MunicipioCiudadContribuyente, FieldType.MEMO_FIELD))
                        Fields.Add(New CLS_FieldValues("ClaveEntidadFederativaContribuyente", .ClaveEntidadFederativaContribuyente, FieldType.MEMO_FIELD))
                        Fields.Add(New CLS_FieldValues("ClavePaísContribuyente", .ClavePaísContribuyente, FieldType.MEMO_FIELD))
                        Fields.Add(New CLS_FieldValues("ClaveTipoPedimento", .ClaveTipoPedimento, FieldType.MEMO_FIELD))
                        Fields.Add(New CLS_FieldValues("FechaRecepcionPedimento", .FechaRecepcionPedimento, FieldType.DATE_FIELD))
                        Fields.Add(New CLS_FieldValues("FechaPagoReal", .FechaPagoReal, FieldType.DATE_FIELD))
                    End With

                    ' Passes the Integer from UpdateinBook straight back to the caller.
                    Return MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(BookName, Fields, Nothing, DatosGeneralesInfo.Id, ConnectionString)
                End If
                ' Reached only for a Nothing argument. After wrapping, the message reads
                ' "CLS_DatosGenerales_DAL.Update: No recibí el parámetro correcto."
                Throw New Exception("No recibí el parámetro correcto.")
            Catch ex As Exception
                Dim Err As String = String.Format("CLS_DatosGenerales_DAL.Update: {0}", ex.Message)
                Console.WriteLine(Err)
                Throw New Exception(Err)
            End Try
        End Function

        Public Function Delete(ByVal Id As Integer) As Integer
            Return PROCNASA.DataAccess.SqlHelper.ExecuteScalar(String.Format("UPDATE {0} SET NUM_DOC = NUM_DOC * -1 WHERE NUM_DOC = {1}; SELECT @@RowCount ", HeaderTableName, Id), ConnectionString)
        End Function
    End Class

End Namespace
