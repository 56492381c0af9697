' Reads, inserts, updates and soft-deletes invoice records kept in the "gAduana_Facturas" book,
' mapping each table row to a CLS_Facturas_Info object and back. The constructor must run first:
' it takes the connection string from the global configuration and resolves the physical table
' name. Reads and Delete query that resolved table directly with SQL text, while Insert and Update
' pass a list of field name, value and type entries to the eBOOK helper functions together with
' the book name. A record counts as live only while its NUM_DOC is positive, and Delete hides a
' record by negating that number.
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.DIOT

Namespace DataLayer.DIOT
Public Class CLS_Facturas_DAL


    ''' <summary>
    ''' Book identifier handed to InsertinBook and UpdateinBook, and the key the constructor uses to
    ''' look up the physical header table.
    ''' </summary>
    Public Const BookName As String = "gAduana_Facturas"


#Region " Properties "
    ''' <summary>
    ''' Starts out equal to BookName and keeps that value unless the constructor finds a configured
    ''' connection string and replaces it with the name CLS_MAESTRA returns; the reads and Delete
    ''' build their SQL from this field.
    ''' </summary>
    Public HeaderTableName As String = BookName

    Private m_ConnectionString As String
    Property ConnectionString() As String
        Get
            Return m_ConnectionString
        End Get
        Set(value As String)
            m_ConnectionString = value
        End Set
    End Property
#End Region

#Region "Constructors "
    Public Sub New()
        ' When the global configuration is missing or its connection string is empty, nothing is
        ' set, so ConnectionString stays Nothing and HeaderTableName stays BookName until a caller
        ' assigns them.
        If Not PROCNASA.GLOBAL.CONFIG Is Nothing AndAlso Not String.IsNullOrEmpty(PROCNASA.GLOBAL.CONFIG.SystemConnectionString) Then
            ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString
            Dim Maestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            HeaderTableName = Maestra.GetHeaderTableName(BookName)
        End If
    End Sub
#End Region

#Region "Read Methods"
    Public Function GetEntityObject() As DataTable
        Try
            ' The NUM_DOC > 0 filter leaves out rows that Delete has negated.
            Dim SQL As String = String.Format("SELECT * FROM {0} WHERE NUM_DOC > 0",
                                                  HeaderTableName)
            Dim dt As DataTable = SqlHelper.ExecuteDatatable(SQL, ConnectionString)
            ' An empty result comes back as Nothing rather than as an empty DataTable, so callers
            ' must test for Nothing before reading Rows.
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Return dt
            End If
            Return Nothing
        Catch ex As Exception
            ' Every method except Delete follows this pattern: it prefixes the message with the
            ' class and method name, writes it to the console and throws a new plain Exception
            ' carrying only that text, so callers cannot catch the original exception type.
            Dim Msg As String = String.Format("CLS_Facturas_DAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
    End Function

    Public Function GetEntityObject(Row As DataRow) As CLS_Facturas_Info
        Try

            ' A Nothing row is rejected here, and the catch below rewraps the message like any
            ' other failure.
            If Row Is Nothing Then Throw New Exception("No recibí los datos para llenar el objeto entidad.")


            Dim FacturasInfo As New CLS_Facturas_Info
            If Not Row Is Nothing Then

                With FacturasInfo

                    ' Each column must exist in the row or the indexer throws; a DBNull value
                    ' leaves the matching property at its default instead of assigning it. The Id
                    ' property is never set from the row, so an object built here needs its Id set
                    ' before it is passed to Update.
                    If Not IsDBNull(Row("Clave")) Then .Clave = Row("Clave")
                    If Not IsDBNull(Row("Patente")) Then .Patente = Row("Patente")
                    If Not IsDBNull(Row("Pedimento")) Then .Pedimento = Row("Pedimento")
                    If Not IsDBNull(Row("SeccionAduanera")) Then .SeccionAduanera = Row("SeccionAduanera")
                    ' An empty string is treated like DBNull here, so the date property keeps its
                    ' default instead of failing to convert "".
                    If Not IsDBNull(Row("FechaFacturacion")) AndAlso Row("FechaFacturacion") <> "" Then .FechaFacturacion = Row("FechaFacturacion")
                    If Not IsDBNull(Row("NumeroFactura")) Then .NumeroFactura = Row("NumeroFactura")
                    If Not IsDBNull(Row("TerminoFacturacion")) Then .TerminoFacturacion = Row("TerminoFacturacion")
                    If Not IsDBNull(Row("MonedaFacturacion")) Then .MonedaFacturacion = Row("MonedaFacturacion")
                    If Not IsDBNull(Row("ValorDolares")) Then .ValorDolares = Row("ValorDolares")
                    If Not IsDBNull(Row("ValorMonedaExtranjera")) Then .ValorMonedaExtranjera = Row("ValorMonedaExtranjera")
                    If Not IsDBNull(Row("PaisFacturacion")) Then .PaisFacturacion = Row("PaisFacturacion")
                    If Not IsDBNull(Row("EntidadFedFacturacion")) Then .EntidadFedFacturacion = Row("EntidadFedFacturacion")
                    If Not IsDBNull(Row("IndentFiscalProveedor")) Then .IndentFiscalProveedor = Row("IndentFiscalProveedor")
                    If Not IsDBNull(Row("ProveedorMercancia")) Then .ProveedorMercancia = Row("ProveedorMercancia")
                    If Not IsDBNull(Row("CalleProveedor")) Then .CalleProveedor = Row("CalleProveedor")
                    If Not IsDBNull(Row("NumInteriorProveedor")) Then .NumInteriorProveedor = Row("NumInteriorProveedor")
                    If Not IsDBNull(Row("NumExteriorProveedor")) Then .NumExteriorProveedor = Row("NumExteriorProveedor")
                    If Not IsDBNull(Row("CpProveedor")) Then .CpProveedor = Row("CpProveedor")
                    If Not IsDBNull(Row("MunicipioProveedor")) Then .MunicipioProveedor = Row("MunicipioProveedor")
                    ' Unlike FechaFacturacion, an empty-string FechaPagoReal is not skipped and is
                    ' assigned as-is.
                    If Not IsDBNull(Row("FechaPagoReal")) Then .FechaPagoReal = Row("FechaPagoReal")

                End With
            End If

            Return FacturasInfo
        Catch ex As Exception
            Dim Msg As String = String.Format("CLS_Facturas_DAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
    End Function

    ''' <summary>
    ''' Looks up a single live record by NUM_DOC. A deleted record, whose NUM_DOC is now negative,
    ''' fails the NUM_DOC &gt; 0 test and is treated as not found.
    ''' </summary>
    Public Function GetEntityObject(Id As Integer) As CLS_Facturas_Info
        Try


            Dim dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE NUM_DOC = {1} AND NUM_DOC > 0",
                                                                           HeaderTableName,
                                                                           Id), ConnectionString)

            ' When no row matches, the caller gets this new, unfilled object rather than Nothing,
            ' which differs from the parameterless overload. When several rows match, only the
            ' first is mapped.
            Dim FacturasInfo As New CLS_Facturas_Info
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                FacturasInfo = GetEntityObject(dt.Rows(0))
            End If

            Return FacturasInfo
        Catch ex As Exception
            Dim Msg As String = String.Format("CLS_Facturas_DAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
    End Function


#End Region

#Region "Write Methods"

    ''' <summary>
    ''' Builds one field entry per column, with the column name, the value from the entity and the
    ''' field type, and hands the list to InsertinBook for BookName. The integer it returns is
    ''' whatever InsertinBook returns.
    ''' </summary>
    Public Function Insert(FacturasInfo As CLS_Facturas_Info) As Integer
        Try
            If Not FacturasInfo Is Nothing Then

                Dim NewFieldValues As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)
                With FacturasInfo

                    ' The four key columns are sent with the EnteroLargo type and the text columns
                    ' below with TextoMedio; the column names must match the ones read back in
                    ' GetEntityObject(Row).
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Clave", .Clave, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.EnteroLargo))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Patente", .Patente, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.EnteroLargo))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Pedimento", .Pedimento, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.EnteroLargo))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("SeccionAduanera", .SeccionAduanera, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.EnteroLargo))
                    ' A FechaFacturacion still at Date.MinValue, the default for an unset Date, is
                    ' sent as Nothing so that the placeholder value is not stored as an invoice
                    ' date.
                    If Not .FechaFacturacion.Equals(Date.MinValue) Then
                        NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("FechaFacturacion", .FechaFacturacion, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Texto))
                    Else
                        NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("FechaFacturacion", Nothing, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Texto))
                    End If

                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NumeroFactura", .NumeroFactura, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TextoMedio))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TerminoFacturacion", .TerminoFacturacion, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TextoMedio))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("MonedaFacturacion", .MonedaFacturacion, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TextoMedio))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ValorDolares", .ValorDolares, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.DoublePrecision))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ValorMonedaExtranjera", .ValorMonedaExtranjera, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.DoublePrecision))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("PaisFacturacion", .PaisFacturacion, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TextoMedio))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("EntidadFedFacturacion", .EntidadFedFacturacion, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TextoMedio))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("IndentFiscalProveedor", .IndentFiscalProveedor, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TextoMedio))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ProveedorMercancia", .ProveedorMercancia, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TextoMedio))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CalleProveedor", .CalleProveedor, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TextoMedio))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NumInteriorProveedor", .NumInteriorProveedor, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TextoMedio))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NumExteriorProveedor", .NumExteriorProveedor, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TextoMedio))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CpProveedor", .CpProveedor, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TextoMedio))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("MunicipioProveedor", .MunicipioProveedor, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TextoMedio))
                    ' FechaPagoReal has no Date.MinValue check and is always sent with its current
                    ' value.
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("FechaPagoReal", .FechaPagoReal, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Texto))

                End With

                ' Uses BookName rather than HeaderTableName, so the eBOOK helper resolves the
                ' target table itself.
                Return CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(BookName, NewFieldValues, Nothing, ConnectionString)

            Else
                Throw New Exception("No recibí el parámetro correcto.")
            End If

        Catch ex As Exception

            Dim Msg As String = String.Format("CLS_Facturas_DAL.Insert: {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)

        End Try

    End Function

    ''' <summary>
    ''' Sends the same column list as Insert to UpdateinBook, keyed by FacturasInfo.Id. A Nothing
    ''' argument throws, and that error is rewrapped by the catch below.
    ''' </summary>
    Public Function Update(FacturasInfo As CLS_Facturas_Info) As Integer
        Try
            If Not FacturasInfo Is Nothing Then

                Dim NewFieldValues As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)
                With FacturasInfo

                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Clave", .Clave, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.EnteroLargo))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Patente", .Patente, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.EnteroLargo))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Pedimento", .Pedimento, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.EnteroLargo))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("SeccionAduanera", .SeccionAduanera, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.EnteroLargo))
                    ' Unlike Insert, this sends FechaFacturacion without the Date.MinValue check,
                    ' so an unset date reaches UpdateinBook as Date.MinValue.
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("FechaFacturacion", .FechaFacturacion, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Texto))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NumeroFactura", .NumeroFactura, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TextoMedio))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TerminoFacturacion", .TerminoFacturacion, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TextoMedio))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("MonedaFacturacion", .MonedaFacturacion, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TextoMedio))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ValorDolares", .ValorDolares, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.DoublePrecision))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ValorMonedaExtranjera", .ValorMonedaExtranjera, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.DoublePrecision))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("PaisFacturacion", .PaisFacturacion, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TextoMedio))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("EntidadFedFacturacion", .EntidadFedFacturacion, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TextoMedio))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("IndentFiscalProveedor", .IndentFiscalProveedor, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TextoMedio))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ProveedorMercancia", .ProveedorMercancia, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TextoMedio))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CalleProveedor", .CalleProveedor, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TextoMedio))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NumInteriorProveedor", .NumInteriorProveedor, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TextoMedio))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NumExteriorProveedor", .NumExteriorProveedor, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TextoMedio))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CpProveedor", .CpProveedor, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TextoMedio))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("MunicipioProveedor", .MunicipioProveedor, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TextoMedio))
                    NewFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("FechaPagoReal", .FechaPagoReal, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Texto))

                End With

                ' FacturasInfo.Id selects the record to change; GetEntityObject(Row) does not fill
                ' it, so the caller has to set it first.
                Return CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(BookName, NewFieldValues, Nothing, FacturasInfo.Id, ConnectionString)

            Else
                Throw New Exception("No recibí el parámetro correcto.")
            End If

        Catch ex As Exception

            Dim Msg As String = String.Format("CLS_Facturas_DAL.Update: {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)

        End Try

    End Function

    ''' <summary>
    ''' Soft delete. For example, with Id 15 the matching row's NUM_DOC becomes -15, so the reads
    ''' above no longer return it, and a second Delete(15) matches nothing and returns 0. Passing
    ''' -15 would match the hidden row and turn its NUM_DOC back to 15.
    ''' </summary>
    Public Function Delete(Id As Integer) As Integer
        ' The trailing SELECT @@RowCount makes ExecuteScalar return the number of rows the UPDATE
        ' changed. This method has no Try block, so database errors reach the caller without the
        ' class and method prefix.
        Return SqlHelper.ExecuteScalar(String.Format("UPDATE {0} SET NUM_DOC = NUM_DOC * -1 WHERE NUM_DOC = {1}; SELECT @@RowCount ",
                                                     HeaderTableName,
                                                     Id), ConnectionString)

    End Function

#End Region

End Class
End Namespace
