Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.Multiempresa

Namespace DataLayer.Multiempresa
    Public Class CLS_BitacoraMultimepresa_DAL

#Region "Declaraciones"

        ''' <summary>
        ''' Logical book key used both to look up the physical table names and to address the book
        ''' in InsertinBook and UpdateinBook, so changing it points every operation at a different
        ''' book.
        ''' </summary>
        Public Const BookName As String = "BitacoraMultiempresa"
        ''' <summary>
        ''' Table targeted by UpdateStatuImport. It stays empty unless a caller assigns it, and
        ''' while it is empty that method does nothing.
        ''' </summary>
        Public ExternalBookName As String = String.Empty
        ''' <summary>
        ''' Filled by the constructor from the master data layer. It stays String.Empty when no
        ''' connection string was available, which makes GetEntityObjectEnc return Nothing and
        ''' leaves the table names blank in GetQueryBitacoraByExecuteDet.
        ''' </summary>
        Public HeaderTableName As String = String.Empty
        ''' <summary>
        ''' Filled together with HeaderTableName. While it is empty, GetEntityObjectDet returns
        ''' Nothing.
        ''' </summary>
        Public DetailTableName As String = String.Empty
        ''' <summary>
        ''' Created only when a connection string is known at construction time, otherwise left as
        ''' Nothing.
        ''' </summary>
        Public MaestraDAL As LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA

        Public Const SubSetName As String = "SubSet-BitacoraMultiempresa"

        Private _ConnectionString As String
        Public Property ConnectionString() As String
            Get
                Return _ConnectionString
            End Get
            Set(ByVal value As String)
                _ConnectionString = value
            End Set
        End Property

        ''' <summary>
        ''' On a new instance ConnectionString is still Nothing, so the first check always passes
        ''' and the global SystemConnectionString is copied whenever it is non-empty.
        ''' </summary>
        Public Sub New()
            If String.IsNullOrEmpty(Me.ConnectionString) Then
                If Not LORVAVEX.PROCNASA.[GLOBAL].CONFIG.SystemConnectionString Is Nothing AndAlso Not String.IsNullOrEmpty(LORVAVEX.PROCNASA.[GLOBAL].CONFIG.SystemConnectionString) Then
                    Me.ConnectionString = LORVAVEX.PROCNASA.[GLOBAL].CONFIG.SystemConnectionString
                End If
            End If

            ' Table names are looked up once, here. If configuration was empty they keep
            ' String.Empty, and setting ConnectionString afterwards does not fill them.
            If Not String.IsNullOrEmpty(Me.ConnectionString) Then
                MaestraDAL = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
                MaestraDAL.ConnectionString = Me.ConnectionString
                Me.HeaderTableName = Me.MaestraDAL.GetHeaderTableName(BookName)
                Me.DetailTableName = Me.MaestraDAL.GetDetailTableName(BookName)
            End If
        End Sub

#End Region

#Region "Métodos"

        ''' <summary>
        ''' Returns whatever InsertinBook returns. A Nothing argument raises an exception that the
        ''' Catch below wraps again, so the caller sees the inner message nested after the "Insert
        ''' :" prefix.
        ''' </summary>
        Public Function Insert(BitacoraMultiempresa As CLS_BitacoraMultiempresa_Info) As Integer
            Try
                If Not BitacoraMultiempresa Is Nothing Then
                    Dim HeaderList = New List(Of CLS_FieldValues)
                    ' Stays Nothing when there are no details, so InsertinBook receives Nothing
                    ' rather than an empty list.
                    Dim DetailList As List(Of List(Of CLS_FieldValues)) = Nothing

                    ' The eight header fields are sent in this fixed order. Each value is turned
                    ' into text with CStr and tagged as date, character or integer so the book
                    ' layer knows how to read it.
                    With BitacoraMultiempresa
                        HeaderList.Add(New CLS_FieldValues("FechaEjecucion", CStr(.FechaEjecucion), FieldType.Date))
                        HeaderList.Add(New CLS_FieldValues("FechaTerminacion", CStr(.FechaTerminacion), FieldType.Date))
                        HeaderList.Add(New CLS_FieldValues("FechaInicio", CStr(.FechaInicio), FieldType.Date))
                        HeaderList.Add(New CLS_FieldValues("FechaFin", CStr(.FechaFin), FieldType.Date))
                        HeaderList.Add(New CLS_FieldValues("RFC", CStr(.RFC), FieldType.Char))
                        HeaderList.Add(New CLS_FieldValues("NumBuscados", CStr(.NumBuscados), FieldType._Integer))
                        HeaderList.Add(New CLS_FieldValues("NumError", CStr(.NumError), FieldType._Integer))
                        HeaderList.Add(New CLS_FieldValues("NumImportados", CStr(.NumImportados), FieldType._Integer))
                    End With

                    ' A Nothing collection and an empty one both skip detail building. Each detail
                    ' item becomes its own list of seven field triples, added in the collection's
                    ' order.
                    If Not BitacoraMultiempresa.details Is Nothing AndAlso BitacoraMultiempresa.details.Count <> 0 Then
                        DetailList = New List(Of List(Of CLS_FieldValues))
                        For Each infoDeatil As CLS_BitacoraMultiempresa_Info.detailsInfo In BitacoraMultiempresa.details
                            Dim myList = New List(Of CLS_FieldValues)

                            myList.Add(New CLS_FieldValues("UUID", CStr(infoDeatil.UUID), FieldType.Char))
                            myList.Add(New CLS_FieldValues("FechaCreacion", CStr(infoDeatil.FechaCreacion), FieldType.Date))
                            myList.Add(New CLS_FieldValues("RealizadoPor", CStr(infoDeatil.RealizadoPor), FieldType.Char))
                            myList.Add(New CLS_FieldValues("Archivo", CStr(infoDeatil.Archivo), FieldType.Char))
                            myList.Add(New CLS_FieldValues("RFCEmpresa", CStr(infoDeatil.RFCEmpresa), FieldType.Char))
                            myList.Add(New CLS_FieldValues("Mensaje", CStr(infoDeatil.Mensaje), FieldType.Char))
                            myList.Add(New CLS_FieldValues("Status", CStr(infoDeatil.Status), FieldType.Char))
                            DetailList.Add(myList)
                        Next
                    End If

                    Return LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(BookName, HeaderList, DetailList, Me.ConnectionString)
                Else
                    Throw New Exception("Update: No recibí los parámetros necesarios para ejecutar esta función.")
                End If
            Catch ex As Exception
                ' Only the message is kept. The caught exception is not attached as
                ' InnerException, so its stack trace does not reach the caller.
                Throw New Exception(String.Format("Insert :{0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Rewrites the document identified by Id using the same header and detail field sets as
        ''' Insert, and returns whatever UpdateinBook returns.
        ''' </summary>
        Public Function Update(BitacoraMultiempresa As CLS_BitacoraMultiempresa_Info) As Integer
            Try
                If Not BitacoraMultiempresa Is Nothing Then
                    Dim HeaderList = New List(Of CLS_FieldValues)
                    Dim DetailList As List(Of List(Of CLS_FieldValues))

                    With BitacoraMultiempresa
                        HeaderList.Add(New CLS_FieldValues("FechaEjecucion", CStr(.FechaEjecucion), FieldType.Date))
                        HeaderList.Add(New CLS_FieldValues("FechaTerminacion", CStr(.FechaTerminacion), FieldType.Date))
                        HeaderList.Add(New CLS_FieldValues("FechaInicio", CStr(.FechaInicio), FieldType.Date))
                        HeaderList.Add(New CLS_FieldValues("FechaFin", CStr(.FechaFin), FieldType.Date))
                        HeaderList.Add(New CLS_FieldValues("RFC", CStr(.RFC), FieldType.Char))
                        HeaderList.Add(New CLS_FieldValues("NumBuscados", CStr(.NumBuscados), FieldType._Integer))
                        HeaderList.Add(New CLS_FieldValues("NumError", CStr(.NumError), FieldType._Integer))
                        HeaderList.Add(New CLS_FieldValues("NumImportados", CStr(.NumImportados), FieldType._Integer))
                    End With

                    ' Unlike Insert, the detail list is always created, so UpdateinBook gets an
                    ' empty list when details is Nothing or has no items.
                    DetailList = New List(Of List(Of CLS_FieldValues))
                    If Not BitacoraMultiempresa.details Is Nothing Then
                    For Each infoDeatil As CLS_BitacoraMultiempresa_Info.detailsInfo In BitacoraMultiempresa.details
                        Dim myList = New List(Of CLS_FieldValues)

                        myList.Add(New CLS_FieldValues("UUID", CStr(infoDeatil.UUID), FieldType.Char))
                        myList.Add(New CLS_FieldValues("FechaCreacion", CStr(infoDeatil.FechaCreacion), FieldType.Date))
                        myList.Add(New CLS_FieldValues("RealizadoPor", CStr(infoDeatil.RealizadoPor), FieldType.Char))
                        myList.Add(New CLS_FieldValues("Archivo", CStr(infoDeatil.Archivo), FieldType.Char))
                        myList.Add(New CLS_FieldValues("RFCEmpresa", CStr(infoDeatil.RFCEmpresa), FieldType.Char))
                        myList.Add(New CLS_FieldValues("Mensaje", CStr(infoDeatil.Mensaje), FieldType.Char))
                        myList.Add(New CLS_FieldValues("Status", CStr(infoDeatil.Status), FieldType.Char))

                        DetailList.Add(myList)
                    Next
                    End If

                    ' Id is converted with CLng for the key argument. An Id of 0 is passed through
                    ' unchanged.
                    Return LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(BookName, HeaderList, DetailList, CLng(BitacoraMultiempresa.Id), Me.ConnectionString)
                Else
                    Throw New Exception("Update: No recibí los parámetros necesarios para ejecutar esta función.")
                End If
            Catch ex As Exception
                Throw New Exception(String.Format("Update :{0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Needs both table names to be set but reads only the header table. It returns every
        ''' header column except FechaTerminacion, or Nothing when a name is missing.
        ''' </summary>
        Public Function GetEntityObjectEnc() As DataTable
            Try
                If Not String.IsNullOrEmpty(Me.HeaderTableName) AndAlso Not String.IsNullOrEmpty(Me.DetailTableName) Then
                    Dim query As New Text.StringBuilder
                    query.AppendFormat("SELECT ")
                    query.AppendFormat("{0}, ", "NUM_DOC")
                    query.AppendFormat("{0}, ", "FechaEjecucion")
                    query.AppendFormat("{0}, ", "FechaInicio")
                    query.AppendFormat("{0}, ", "FechaFin")
                    query.AppendFormat("{0}, ", "RFC")
                    query.AppendFormat("{0}, ", "NumBuscados")
                    query.AppendFormat("{0}, ", "NumError")
                    query.AppendFormat("{0} ", "NumImportados")
                    query.AppendFormat("FROM {0} ", Me.HeaderTableName)
                    ' Rows whose NUM_DOC is 0 or negative are excluded. There is no date filter,
                    ' so every other header row comes back.
                    query.AppendFormat("WHERE NUM_DOC > 0")

                    Return SqlHelper.ExecuteDatatable(query.ToString, Me.ConnectionString)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Throw New Exception(String.Format("GetEntityObjectDet: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Reads every detail row with NUM_DOC above 0 but does not select NUM_DOC itself, so rows
        ''' in this result cannot be matched to their header.
        ''' </summary>
        Public Function GetEntityObjectDet() As DataTable
            Try
                If Not String.IsNullOrEmpty(Me.DetailTableName) Then
                    Dim query As New Text.StringBuilder
                    query.AppendFormat("SELECT ")
                    query.AppendFormat("{0}, ", "UUID")
                    query.AppendFormat("{0}, ", "FechaCreacion")
                    query.AppendFormat("{0}, ", "RealizadoPor")
                    query.AppendFormat("{0}, ", "Archivo")
                    query.AppendFormat("{0}, ", "RFCEmpresa")
                    query.AppendFormat("{0}, ", "Status")
                    query.AppendFormat("{0} ", "Mensaje")
                    query.AppendFormat("FROM {0} ", Me.DetailTableName)
                    query.AppendFormat("WHERE NUM_DOC > 0")
                    Return SqlHelper.ExecuteDatatable(query.ToString, Me.ConnectionString)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Throw New Exception(String.Format("GetEntityObjectDet: {0}", ex.Message))
            End Try
        End Function

        Public Shared Function GetQueryBitacoraByCreationEnc() As String
            Try
                Dim query As New Text.StringBuilder
                query.AppendFormat("SELECT ")
                query.AppendFormat("{0}, ", "NUM_DOC")
                query.AppendFormat("{0}, ", "FechaEjecucion")
                query.AppendFormat("{0}, ", "FechaInicio")
                query.AppendFormat("{0}, ", "FechaFin")
                query.AppendFormat("{0}, ", "RFC")
                query.AppendFormat("{0}, ", "NumBuscados")
                query.AppendFormat("{0}, ", "NumError")
                query.AppendFormat("{0} ", "NumImportados")
                query.AppendFormat("FROM <Bitacora> WHERE {0} > 0 ", "NUM_DOC")
                ' DateAdd(dd, DateDiff(dd, 0, x), 0) truncates a date to midnight, and here only
                ' the parameters are truncated, not the stored columns. For example, a stored
                ' FechaFin of 10:00 on the same day as @FechaFin fails the <= test, because 10:00
                ' is later than that day's 00:00.
                query.AppendFormat("And {0} >= DateAdd(dd, DateDiff(dd, 0, @FechaInicio ),0) ", "FechaInicio")
                query.AppendFormat("And {0} <= DateAdd(dd, DateDiff(dd, 0, @FechaFin ),0) ", "FechaFin")

                Return query.ToString
            Catch ex As Exception
                Throw New Exception(String.Format("GetEntityObject :{0}", ex.Message))
            End Try
        End Function

        Public Shared Function GetQueryBitacoraByExecute() As String
            Try
                Dim query As New Text.StringBuilder
                query.AppendFormat("SELECT ")
                query.AppendFormat("{0}, ", "NUM_DOC")
                query.AppendFormat("{0}, ", "FechaEjecucion")
                query.AppendFormat("{0}, ", "FechaInicio")
                query.AppendFormat("{0}, ", "FechaFin")
                query.AppendFormat("{0}, ", "RFC")
                query.AppendFormat("{0}, ", "NumBuscados")
                query.AppendFormat("{0}, ", "NumError")
                query.AppendFormat("{0} ", "NumImportados")
                query.AppendFormat("FROM <Bitacora> WHERE {0} > 0 ", "NUM_DOC")
                query.AppendFormat("And DateAdd(dd, DateDiff(dd, 0, {0}), 0) >= DateAdd(dd, DateDiff(dd, 0, @FechaInicio), 0) and DateAdd(dd, DateDiff(dd, 0, {0}), 0) <= DateAdd(dd, DateDiff(dd, 0, @FechaFin), 0)", "FechaEjecucion")

                Return query.ToString
            Catch ex As Exception
                Throw New Exception(String.Format("GetQueryBitacoraByExecute: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' An instance method because it needs the looked-up table names. It joins detail rows to
        ''' their header on NUM_DOC and filters on the header's execution day, including both end
        ''' days, as GetQueryBitacoraByExecute does.
        ''' </summary>
        Public Function GetQueryBitacoraByExecuteDet() As String
            Try
                Dim query As New Text.StringBuilder
                query.AppendFormat("SELECT ")
                query.AppendFormat("BitacoraDet.{0}, ", "NUM_DOC")
                query.AppendFormat("BitacoraDet.{0}, ", "UUID")
                query.AppendFormat("BitacoraDet.{0}, ", "FechaCreacion")
                query.AppendFormat("BitacoraDet.{0}, ", "RealizadoPor")
                query.AppendFormat("BitacoraDet.{0}, ", "Archivo")
                query.AppendFormat("BitacoraDet.{0}, ", "RFCEmpresa")
                query.AppendFormat("BitacoraDet.{0}, ", "Status")
                query.AppendFormat("BitacoraDet.{0} ", "Mensaje")
                query.AppendFormat("FROM {0} AS BitacoraEnc ", Me.HeaderTableName)
                query.AppendFormat("INNER JOIN {0} AS BitacoraDet ON BitacoraEnc.{1} = BitacoraDet.{2} ", Me.DetailTableName, "NUM_DOC", "NUM_DOC")
                query.AppendFormat("WHERE BitacoraEnc.{0} > 0 ", "NUM_DOC")
                query.AppendFormat("And DATEADD(DD, DATEDIFF(DD, 0, BITACORAENC.{0}), 0) BETWEEN DATEADD(DD, DATEDIFF(DD, 0, @FECHAINICIO), 0) AND DATEADD(DD, DATEDIFF(DD, 0, @FECHAFIN), 0)", "FechaEjecucion")

                Return query.ToString
            Catch ex As Exception
                Throw New Exception(String.Format("GetQueryBitacoraByExecute: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Sets Procesado to ValueUpdate on every row of ExternalBookName whose ColumnKey value is
        ''' in List. Nothing runs when List or ExternalBookName is empty.
        ''' </summary>
        Public Sub UpdateStatuImport(List As String, ColumnKey As String, ValueUpdate As String)
            Try
                If Not String.IsNullOrEmpty(List) AndAlso Not String.IsNullOrEmpty(Me.ExternalBookName) Then
                    Dim query As New Text.StringBuilder
                    ' Single quotes in ValueUpdate are doubled, and Nothing becomes empty text.
                    ' List and ColumnKey are inserted as given, so List must already be a
                    ' comma-separated SQL list such as 1,2,3 or 'A','B'.
                    query.AppendFormat("UPDATE {0} SET Procesado = '{1}' WHERE {2} IN({3})", Me.ExternalBookName, If(ValueUpdate, String.Empty).Replace("'", "''"), ColumnKey, List)
                    ' ExecuteScalar only runs the statement here. Its return value is ignored, and
                    ' no affected-row count is reported.
                    SqlHelper.ExecuteScalar(query.ToString, Me.ConnectionString)

                End If
            Catch ex As Exception
                Throw New Exception(String.Format("UpdateStatuImport: {0}", ex.Message))
            End Try
        End Sub
#End Region

    End Class
End Namespace
