' Maps visor records between a database table and CLS_VisoresSATDataInfo entities, using raw SQL
' built as strings and run through SqlHelper with the instance ConnectionString. Reads go from
' GetSimpleDatatableBy, which turns the non-default fields of a filter entity into a WHERE clause,
' through FindBy, which converts each row with GetEntityObject. Writes go through GetListValues
' into InsertinBook and UpdateinBook. Soft deletes negate a column instead of removing rows, and
' every read starts with NUM_DOC > 0. As a result, rows whose NUM_DOC was negated no longer show
' up, while Destroy methods remove rows for good.
Imports System.Reflection
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports FieldType = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType

Namespace DataLayer
Public Class CLS_VisoresSATDataDAL
    ''' <summary>
    ''' Table name used in every SQL statement here and passed to InsertinBook and UpdateinBook.
    ''' </summary>
    Public Const BookName As String = "VisoresSATData_ENC"
    Public Const BookNameDet As String = "VisoresSATData_DET"

    Private _ConnectionString As String
    Public Property ConnectionString() As String
        Get
            Return _ConnectionString
        End Get
        Set(ByVal value As String)
            _ConnectionString = value
        End Set
    End Property

#Region " CONSTRUCTORES "

    '-----------------------------------------------------


    Public Sub New()
        ' ConnectionString stays Nothing when the global config or its connection string is
        ' missing, so callers must then set the property before any query runs.
        If Not [GLOBAL].CONFIG Is Nothing Then
            If Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
            End If
        End If
    End Sub


#End Region
    ''' <summary>
    ''' Builds the column/value list shared by Insert and Update. NUM_DOC is not in it; Update
    ''' passes the Id separately as the row key.
    ''' </summary>
    Private Function GetListValues(ObjInfo As CLS_VisoresSATDataInfo) As List(Of CLS_FieldValues)
        Dim _list As New List(Of CLS_FieldValues) From {
            New CLS_FieldValues("FACTURA_DIRECCION", ObjInfo.FacturaDireccion, FieldType.Varchar),
            New CLS_FieldValues("CFDI_TIPO", ObjInfo.CFDITipo, FieldType.Varchar),
            New CLS_FieldValues("REGIMEN", ObjInfo.Regimen, FieldType.Varchar),
            New CLS_FieldValues("METODO_DE_PAGO", ObjInfo.MetodoDePago, FieldType.Varchar),
            New CLS_FieldValues("CON_LEYENDA_FISCAL_PODEBI", ObjInfo.ConLeyendaFiscalPODEBI, FieldType.Varchar),
            New CLS_FieldValues("EJERCICIO", ObjInfo.Ejercicio, FieldType.Numeric),
            New CLS_FieldValues("VISOR_TIPO", ObjInfo.VisorTipo, FieldType.Varchar)
            }

        ' Nullable dates are added only when they hold a value, so a missing date leaves that
        ' column out of the statement instead of writing it.
        If ObjInfo.FechaDeCorte.HasValue Then
            _list.Add(New CLS_FieldValues("FECHA_CORTE", ObjInfo.FechaDeCorte.Value, FieldType.Datetime))
        End If
        If ObjInfo.FechaDeGeneracion.HasValue Then
            _list.Add(New CLS_FieldValues("FECHA_GENERACION", ObjInfo.FechaDeGeneracion.Value, FieldType.Datetime))
        End If
        Return _list
    End Function

    Public Function GetSimpleDatatableBy(ObjInfo As CLS_VisoresSATDataInfo) As DataTable
        Try
            If ObjInfo Is Nothing Then
                Throw New Exception("Sin datos en la entidad")
            End If

            Dim _DefaultObject As New CLS_VisoresSATDataInfo

            ' Base condition on every read: it hides rows whose NUM_DOC was negated by Delete or
            ' DeleteAll, and lets each optional filter below start with AND.
            Dim _Where As String = String.Format("WHERE {0} > 0 ", "NUM_DOC")
            ' A fresh entity supplies the default values, so only fields that differ from what its
            ' constructor sets become filters.
            If ObjInfo.Id > _DefaultObject.Id Then
                _Where &= String.Format("AND {0} = {1} ", "NUM_DOC", ObjInfo.Id)
            End If

            ' Single quotes are doubled before the value goes into the quoted literal, for example
            ' a'b becomes 'a''b'.
            If ObjInfo.FacturaDireccion <> _DefaultObject.FacturaDireccion Then
                _Where &= String.Format("AND {0} = '{1}' ", "FACTURA_DIRECCION", ObjInfo.FacturaDireccion.Replace("'", "''"))
            End If
            If ObjInfo.CFDITipo <> _DefaultObject.CFDITipo Then
                _Where &= String.Format("AND {0} = '{1}' ", "CFDI_TIPO", ObjInfo.CFDITipo.Replace("'", "''"))
            End If
            If ObjInfo.Regimen <> _DefaultObject.Regimen Then
                _Where &= String.Format("AND {0} = '{1}' ", "REGIMEN", ObjInfo.Regimen.Replace("'", "''"))
            End If
            If ObjInfo.MetodoDePago <> _DefaultObject.MetodoDePago Then
                _Where &= String.Format("AND {0} = '{1}' ", "METODO_DE_PAGO", ObjInfo.MetodoDePago.Replace("'", "''"))
            End If
            If ObjInfo.ConLeyendaFiscalPODEBI <> _DefaultObject.ConLeyendaFiscalPODEBI Then
                _Where &= String.Format("AND {0} = '{1}' ", "CON_LEYENDA_FISCAL_PODEBI", ObjInfo.ConLeyendaFiscalPODEBI.Replace("'", "''"))
            End If
            ' Uses greater-than, so a year at or below the default adds no filter; a year negated
            ' by DeleteByYear therefore cannot be searched for.
            If ObjInfo.Ejercicio > _DefaultObject.Ejercicio Then
                _Where &= String.Format("AND {0} = '{1}' ", "EJERCICIO", ObjInfo.Ejercicio)
            End If
            If ObjInfo.VisorTipo <> _DefaultObject.VisorTipo Then
                _Where &= String.Format("AND {0} = '{1}' ", "VISOR_TIPO", ObjInfo.VisorTipo.Replace("'", "''"))
            End If
            ' A nullable comparison gives Nothing when either side is Nothing, and If treats
            ' Nothing as False, so a date filter is added only when both dates have values and
            ' they differ.
            If ObjInfo.FechaDeCorte <> _DefaultObject.FechaDeCorte Then
                _Where &= String.Format("AND {0} = '{1}' ", "FECHA_CORTE", ObjInfo.FechaDeCorte)
            End If
            If ObjInfo.FechaDeGeneracion <> _DefaultObject.FechaDeGeneracion Then
                _Where &= String.Format("AND {0} = '{1}' ", "FECHA_GENERACION", ObjInfo.FechaDeGeneracion)
            End If

            ' The selected column names must match the ones GetEntityObject reads, or row
            ' conversion fails.
            Return SqlHelper.ExecuteDatatable(String.Format("SELECT {0}, ", "NUM_DOC") &
                                              String.Format("{0}, {1}, ", "FACTURA_DIRECCION", "CFDI_TIPO") &
                                              String.Format("{0}, {1}, ", "REGIMEN", "EJERCICIO") &
                                              String.Format("{0}, {1}, {2}, ", "VISOR_TIPO", "METODO_DE_PAGO", "CON_LEYENDA_FISCAL_PODEBI") &
                                              String.Format("{0}, {1} ", "FECHA_CORTE", "FECHA_GENERACION") &
                                              String.Format("FROM {0} {1}", BookName, _Where), ConnectionString)
        Catch ex As Exception
            ' Each method rethrows with a "ClassName.MethodName: " prefix. Nested calls stack
            ' these, so a failure inside GetSimpleDatatableBy reached through FindBy reads
            ' "CLS_VisoresSATDataDAL.FindBy: CLS_VisoresSATDataDAL.GetSimpleDatatableBy: message".
            ' Only the message text is carried over.
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, MethodBase.GetCurrentMethod().Name, ex.Message, Environment.NewLine))
        End Try
    End Function


    Public Function GetSimpleDatatable() As DataTable
        Try
            ' The filter differs from a default entity only in Id, so the Id condition is added
            ' only if 0 exceeds the default Id.
            Return GetSimpleDatatableBy(New CLS_VisoresSATDataInfo With {.Id = 0})
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, MethodBase.GetCurrentMethod().Name, ex.Message, Environment.NewLine))
        End Try
    End Function
    Public Function GetEntityObject(Row As DataRow) As CLS_VisoresSATDataInfo
        Try
            If Row Is Nothing Then
                Throw New Exception("Sin datos en DataRow")
            End If

            ' If the column is null or cannot be parsed, the date stays Nothing, so the entity
            ' gets an empty date with HasValue False.
            Dim _Corte As Date? = Nothing
            Dim _CorteValue As Date
            ' A DBNull column turns into an empty string here, which TryParse rejects, so the date
            ' stays Nothing.
            If Date.TryParse(Convert.ToString(Row("FECHA_CORTE").ToString), _CorteValue) Then _Corte = _CorteValue
            Dim _Generacion As Date? = Nothing
            Dim _GeneracionValue As Date
            If Date.TryParse(Convert.ToString(Row("FECHA_GENERACION").ToString), _GeneracionValue) Then _Generacion = _GeneracionValue

            ' NUM_DOC and EJERCICIO go through Integer.Parse, so a null or non-numeric value
            ' throws and surfaces as the wrapped exception.
            Return New CLS_VisoresSATDataInfo With {
                        .Id = Integer.Parse(Row("NUM_DOC").ToString),
                        .FacturaDireccion = Row("FACTURA_DIRECCION").ToString,
                        .CFDITipo = Row("CFDI_TIPO").ToString,
                        .Regimen = Row("REGIMEN").ToString,
                        .MetodoDePago = Row("METODO_DE_PAGO").ToString,
                        .ConLeyendaFiscalPODEBI = Row("CON_LEYENDA_FISCAL_PODEBI").ToString,
                        .Ejercicio = Integer.Parse(Row("EJERCICIO").ToString),
                        .VisorTipo = Row("VISOR_TIPO").ToString,
                        .FechaDeCorte = _Corte,
                        .FechaDeGeneracion = _Generacion
                }
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, MethodBase.GetCurrentMethod().Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    '-----------------------------------------------------

    Public Function FindBy(ObjInfo As CLS_VisoresSATDataInfo) As List(Of CLS_VisoresSATDataInfo)
        Try
            Dim _Table As DataTable = GetSimpleDatatableBy(ObjInfo)
            Dim _List As New List(Of CLS_VisoresSATDataInfo)

            ' An empty or missing table yields an empty list rather than Nothing.
            If Not _Table Is Nothing AndAlso _Table.Rows.Count > 0 Then
                For Each _Row As DataRow In _Table.Rows
                    _List.Add(GetEntityObject(_Row))
                Next
            End If

            Return _List
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, MethodBase.GetCurrentMethod().Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    Public Function GetEntityObjects() As List(Of CLS_VisoresSATDataInfo)
        Try
            ' A fresh entity compared against another fresh entity adds no optional filter, so
            ' this returns every row with a positive NUM_DOC.
            Return FindBy(New CLS_VisoresSATDataInfo)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, MethodBase.GetCurrentMethod().Name, ex.Message, Environment.NewLine))
        End Try
    End Function

#Region " METODOS INSERT, UPDATE y DELETE "

    '-----------------------------------------------------

    ''' <summary>
    ''' Inserta un registro en la tabla
    ''' </summary>
    Public Function Insert(ObjInfo As CLS_VisoresSATDataInfo) As Integer
        Try
            ' The entity is not checked for Nothing here; GetListValues reads its properties
            ' directly.
            Return InsertinBook(BookName, GetListValues(ObjInfo), Nothing)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, MethodBase.GetCurrentMethod().Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    ''' <summary>
    ''' Actualiza un registro en la tabla
    ''' </summary>
    Public Function Update(ObjInfo As CLS_VisoresSATDataInfo) As Integer
        Try
            ' ObjInfo.Id identifies the row to change; its value is not among the listed fields.
            Return UpdateinBook(BookName, GetListValues(ObjInfo), Nothing, ObjInfo.Id)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, MethodBase.GetCurrentMethod().Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    '-----------------------------------------------------

    ''' <summary>
    ''' Elimina un registro en la tabla (cambia de signo).
    ''' Cuando se necesita regenerar un visor, dejamos el trazo de los disparados anteriormente.
    ''' </summary>
    Public Function Delete(Id As Integer) As Integer
        Try
            ' Negating marks the row as deleted: NUM_DOC 15 becomes -15, the base NUM_DOC > 0
            ' filter then hides it, and calling Delete(15) again matches no row.
            Return SqlHelper.ExecuteNonQuery(String.Format("UPDATE {0} SET {1} = {1} * (-1) WHERE {1} = {2}", BookName, "NUM_DOC", Id), ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, MethodBase.GetCurrentMethod().Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    Public Function DeleteByYear(Year As Integer) As Integer
        Try
            ' Negates EJERCICIO rather than NUM_DOC, so a row with EJERCICIO 7 becomes -7 but
            ' keeps its positive NUM_DOC and still appears in unfiltered reads.
            Return SqlHelper.ExecuteNonQuery(String.Format("UPDATE {0} SET {1} = {1} * (-1) WHERE {1} = {2}", BookName, "EJERCICIO", Year), ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, MethodBase.GetCurrentMethod().Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    Public Function DeleteAll() As Integer
        Try
            ' Only positive NUM_DOC values are flipped, so rows already negated are not turned
            ' back to positive.
            Return SqlHelper.ExecuteNonQuery(String.Format("UPDATE {0} SET {1} = {1} * (-1) WHERE {1} > 0", BookName, "NUM_DOC"), ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, MethodBase.GetCurrentMethod().Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    '-----------------------------------------------------

    ''' <summary>
    ''' Elimina definitivamente el registro de la tabla
    ''' </summary>
    Public Function Destroy(Id As Integer) As Integer
        Try
            ' Matches the exact NUM_DOC, so removing a soft-deleted row needs its negated value,
            ' for example Destroy(-15).
            Return SqlHelper.ExecuteNonQuery(String.Format("DELETE FROM {0} WHERE {1} = {2}", BookName, "NUM_DOC", Id), ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, MethodBase.GetCurrentMethod().Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    Public Function DestroyByYear(Year As Integer) As Integer
        Try
            ' The NUM_DOC > 0 condition keeps rows that were already soft-deleted with Delete,
            ' even when their year matches.
            Return SqlHelper.ExecuteNonQuery(String.Format("DELETE FROM {0} WHERE {1} = {2} AND {3} > 0", BookName, "EJERCICIO", Year, "NUM_DOC"), ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, MethodBase.GetCurrentMethod().Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    Public Function DestroyAll() As Integer
        Try
            ' Removes every row, including soft-deleted ones, and does not take a WHERE clause.
            Return SqlHelper.ExecuteNonQuery(String.Format("TRUNCATE TABLE {0}", BookName), ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, MethodBase.GetCurrentMethod().Name, ex.Message, Environment.NewLine))
        End Try
    End Function

#End Region

    Public Function GetRegimenesAplicables() As DataTable
        Try
            ' The procedure call and the SELECT run in one batch, so the ##VISORES_APLICABLES
            ' global temporary table read here is the one the procedure fills, on the same
            ' connection. The format argument completes the procedure name as
            ' usp_RPT_RPT_VISORES_SAT_REGIMENES_APLICABLES.
            Return SqlHelper.ExecuteDatatable(String.Format("EXEC usp_RPT_{0} " &
                                               "SELECT * FROM ##VISORES_APLICABLES " &
                                               "ORDER BY VISOR_TIPO, EJERCICIO, FACTURA_DIRECCION, CFDI_TIPO, REGIMEN_INDEX", "RPT_VISORES_SAT_REGIMENES_APLICABLES"), ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, MethodBase.GetCurrentMethod().Name, ex.Message, Environment.NewLine))
        End Try
    End Function


End Class
End Namespace
