Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports System.Text
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.DIOT
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK

Namespace DataLayer.DIOT
Public Class CLS_CuentasTerceros_DAL
    Public Const BookName As String = "gCuentasTerceros"
    Public HeaderTableName As String = String.Empty
    Public Property ConnectionString As String

    Private _CuentasTerceros As String()

    Public Property CuentasTerceros As String()
        Get
            Return _CuentasTerceros
        End Get
        Set(value As String())
            _CuentasTerceros = value
        End Set
    End Property

    Public Sub New()
        ' Default set of ledger account numbers. The property hands out this same array, so a
        ' caller that edits an element changes it here too.
        _CuentasTerceros = New String() {"118.00", "118.01", "118.02", "118.03", "118.04", "119.00", "119.01", "119.02",
                                         "119.03", "119.04", "207.00", "207.01", "207.02", "208.00", "208.01", "208.02",
                                         "209.00", "209.01", "209.02", "213.00", "213.01", "213.02", "213.03", "213.04",
                                         "213.05", "213.06", "213.07"}

        ' Without a configured system connection string, ConnectionString stays Nothing and
        ' HeaderTableName stays empty, so every later query is built with an empty table name.
        If [GLOBAL].CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
            ConnectionString = [GLOBAL].CONFIG.SystemConnectionString

            Dim HeaderName As New CLS_MAESTRA
            HeaderTableName = HeaderName.GetHeaderTableName(BookName)
        End If
    End Sub

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a SQL literal: O'X becomes O''X. Nothing
    ''' stays Nothing, and String.Format writes that as an empty string.
    ''' </summary>
    Private Shared Function EscapeSql(ByVal value As String) As String
        If value Is Nothing Then Return Nothing
        Return value.Replace("'", "''")
    End Function

#Region " Getters "

    ''' <summary>
    ''' Obtiene todas las cuentas de terceros que no están marcadas como borradas
    ''' </summary>
    ''' <returns>Tabla con las cuentas de terceros, de lo contrario regresa Nothing</returns>
    Public Function GetEntityObject() As DataTable
        Try
            Dim TmpDataTable As DataTable

            TmpDataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT {1}, {2}, {3}, {4} FROM {0} WHERE NUM_DOC > 0", HeaderTableName, _
                                                                                                                            "Num_Doc", _
                                                                                                                            "NumeroCuenta", _
                                                                                                                            "Descripcion", _
                                                                                                                            "Origen"), ConnectionString)
            ' An empty result is reported as Nothing, not as an empty table, so callers must check
            ' for Nothing before reading rows.
            If TmpDataTable IsNot Nothing AndAlso TmpDataTable.Rows.Count > 0 Then
                Return TmpDataTable
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ' Only the message is kept in the new exception; the original type and stack trace are
            ' lost.
            Dim ErrMessage As String = String.Format("CLS_CuentasTerceros_DAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(ErrMessage)
            Throw New Exception(ErrMessage)
        End Try
    End Function

    ''' <summary>
    ''' Obtiene todas las cuentas de terceros que no están marcadas como borradas
    ''' </summary>
    ''' <returns>Tabla con las cuentas de terceros, de lo contrario regresa Nothing</returns>
    Public Function SelectAll() As DataTable
        Try
            Dim TmpDataTable As DataTable

            TmpDataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT {1}, {2}, {3}, {4} FROM {0} WHERE NUM_DOC > 0", HeaderTableName, _
                                                                                                                            "Num_Doc", _
                                                                                                                            "NumeroCuenta", _
                                                                                                                            "Descripcion", _
                                                                                                                            "Origen"), ConnectionString)
            ' Same contract as GetEntityObject(): Nothing when no active accounts exist.
            If TmpDataTable IsNot Nothing AndAlso TmpDataTable.Rows.Count > 0 Then
                Return TmpDataTable
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("SelectAll: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Obtiene un objeto entidad a partir de una fila del DataTable proporcionado
    ''' </summary>
    ''' <param name="Row">Row que contiene la información del objeto entidad que se desea recuperar</param>
    ''' <returns>Objeto tipo CuentasTercerosInfo con la información recibida del Row</returns>
    Public Function GetEntityObject(ByVal Row As DataRow) As CLS_CuentasTerceros_Info
        Try
            If Row Is Nothing Then Throw New Exception("No recibí los datos para llenar el objeto entidad.")

            Dim TmpCuentasTerceros As New CLS_CuentasTerceros_Info

            With TmpCuentasTerceros
                If Row IsNot Nothing Then
                    ' The row must have all four columns, or the indexer throws. A DBNull value
                    ' leaves the property at its default.
                    If Not IsDBNull(Row("Num_Doc")) Then .Id = CType(Row("Num_Doc"), Integer)
                    If Not IsDBNull(Row("NumeroCuenta")) Then .NumeroCuenta = CType(Row("NumeroCuenta"), String)
                    If Not IsDBNull(Row("Descripcion")) Then .Descripcion = CType(Row("Descripcion"), String)
                    If Not IsDBNull(Row("Origen")) Then .Origen = CType(Row("Origen"), String)
                End If
            End With

            Return TmpCuentasTerceros
        Catch ex As Exception
            Dim ErrMessage As String = String.Format("CLS_CuentasTerceros_DAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(ErrMessage)
            Throw New Exception(ErrMessage)
        End Try
    End Function

    ''' <summary>
    ''' Obtiene un objeto entidad a partir de un ID proporcionado
    ''' </summary>
    ''' <param name="Id">Integer que debe contener el Id del objeto a buscar</param>
    ''' <returns>Objeto tipo CuentasTercerosInfo con la información encontrada, o un objeto vacío si no se encontró el ID proporcionado</returns>
    Public Function GetEntityObject(ByVal Id As Integer) As CLS_CuentasTerceros_Info
        Try
            ' The NUM_DOC > 0 condition makes a deleted or non-positive Id find no row. The caller
            ' then gets a new CLS_CuentasTerceros_Info with default values instead of Nothing.
            Dim SqlSelect As String = String.Format("SELECT * FROM {0} WHERE NUM_DOC = {1} AND NUM_DOC > 0", HeaderTableName, Id)
            Dim TmpDataTable As DataTable = SqlHelper.ExecuteDatatable(SqlSelect, ConnectionString)
            Dim [Module] As New CLS_CuentasTerceros_Info

            If TmpDataTable IsNot Nothing AndAlso TmpDataTable.Rows.Count > 0 Then
                [Module] = GetEntityObject(TmpDataTable.Rows(0))
            End If

            Return [Module]
        Catch ex As Exception
            Dim ErrMessage As String = String.Format("CLS_CuentasTerceros_DAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(ErrMessage)
            Throw New Exception(ErrMessage)
        End Try
    End Function

#End Region

#Region " Setters "

    ''' <summary>
    ''' Inserta un nuevo registro en la tabla, a partir del objeto entidad proporcionado y retorna el Documento asignado
    ''' </summary>
    ''' <param name="CuentasTercerosInfo">Objeto entidad a partir del cual se realizará la inserción</param>
    ''' <returns>Identificador del nuevo registro</returns>
    Public Function Insert(ByVal CuentasTercerosInfo As CLS_CuentasTerceros_Info) As Integer
        Try
            If CuentasTercerosInfo IsNot Nothing Then
                Dim FieldValues As New List(Of CLS_FieldValues)

                With CuentasTercerosInfo
                    FieldValues.Add(New CLS_FieldValues("NumeroCuenta", .NumeroCuenta))
                    FieldValues.Add(New CLS_FieldValues("Descripcion", .Descripcion))
                    FieldValues.Add(New CLS_FieldValues("Origen", .Origen))
                End With

                'Se manda guardar el registro
                Return Functions.InsertinBook(BookName, FieldValues, Nothing, ConnectionString)
            Else
                Throw New Exception("No recibí el parámetro correcto.")
            End If
        Catch ex As Exception
            Dim ErrMessage As String = String.Format("CLS_CuentasTerceros_DAL.Insert: {0}", ex.Message)
            Console.WriteLine(ErrMessage)
            Throw New Exception(ErrMessage)
        End Try
    End Function

    ''' <summary>
    ''' Actualiza el registro de la tabla perteneciente al Id del objeto entidad proporcionado
    ''' </summary>
    ''' <param name="CuentasTercerosInfo">Objeto entidad a partir del cual se realizará la actualización</param>
    ''' <returns>Identificador del documento actualizado</returns>
    Public Function Update(ByVal CuentasTercerosInfo As CLS_CuentasTerceros_Info) As Integer
        Try
            If CuentasTercerosInfo IsNot Nothing Then
                Dim FieldValues As New List(Of CLS_FieldValues)

                With CuentasTercerosInfo
                    FieldValues.Add(New CLS_FieldValues("NumeroCuenta", .NumeroCuenta))
                    FieldValues.Add(New CLS_FieldValues("Descripcion", .Descripcion))
                    FieldValues.Add(New CLS_FieldValues("Origen", .Origen))
                End With

                ' The row to change is chosen only by CuentasTercerosInfo.Id. The three fields are
                ' written even when they are Nothing.
                Return Functions.UpdateinBook(BookName, FieldValues, Nothing, CuentasTercerosInfo.Id, ConnectionString)
            Else
                Throw New Exception("No recibí el parámetro correcto.")
            End If
        Catch ex As Exception
            Dim ErrMessage As String = String.Format("CLS_CuentasTerceros_DAL.Update: {0}", ex.Message)
            Console.WriteLine(ErrMessage)
            Throw New Exception(ErrMessage)
        End Try
    End Function

    ''' <summary>
    ''' Actualiza un documento de la tabla y marca la cuenta contable como borrada
    ''' </summary>
    ''' <param name="Id">Identificador del documento</param>
    ''' <returns>Total de registros afectados</returns>
    Public Function Delete(ByVal Id As Integer) As Integer
        ' Soft delete: the key is negated, so 15 becomes -15, and every read filtered on NUM_DOC >
        ' 0 stops seeing the row. A second call with 15 matches nothing and returns 0. The
        ' trailing SELECT @@RowCount makes the scalar the number of rows updated.
        Return CInt(SqlHelper.ExecuteScalar(String.Format("UPDATE {0} SET NUM_DOC = NUM_DOC * -1 WHERE NUM_DOC = {1}; SELECT @@RowCount ", HeaderTableName, Id), ConnectionString))
    End Function

    ''' <summary>
    ''' Actualiza los documentos de la tabla y marca las cuentas perteneciente a un origen en específico como borradas
    ''' </summary>
    ''' <param name="origen">Origen que pertenecen las cuentas contables a borrar</param>
    ''' <returns>Total de registros afectados</returns>
    Public Function Delete(ByVal origen As String) As Integer
        ' Marks every row of the given origin as deleted by negating its key. EscapeSql is applied
        ' so a quote in the origin cannot end the literal early.
        Return CInt(SqlHelper.ExecuteScalar(String.Format("UPDATE {0} SET NUM_DOC = NUM_DOC * -1 WHERE ORIGEN = '{1}'; SELECT @@RowCount ", HeaderTableName, EscapeSql(origen)), ConnectionString))
    End Function


#End Region
#Region " Verification "
    ''' <summary>
    ''' Returns the DataTable from ExecuteDatatable typed as Object, so callers must cast it.
    ''' </summary>
    Public Function getCuentasTerceros(ByVal origen As String) As Object
        Try

            Dim _header As New CLS_MAESTRA

            Dim query As New StringBuilder
            ' A Nothing origin throws here, and the error is rethrown with the method name. The
            ' match ignores case, but the WHERE clauses compare ORIGEN with the text exactly as
            ' passed.
            Select Case origen.ToUpper
                Case "CONTANET"
                    ' CAST AS FLOAT turns the grouping code into a number, so "101.01" comes back
                    ' as 101.01 rather than as text.
                    query.AppendLine(String.Format("SELECT CAST(ENC.CodigoAgrupSAT AS FLOAT) AS CodigoAgrupador, DET.NombreCuentaSAT AS Descripcion, ENC.NumCuenta AS NumeroCuenta FROM {0} CUENTA ", HeaderTableName))
                    query.AppendLine(String.Format("INNER JOIN {0} ENC ON ENC.NUMCUENTA = CUENTA.NUMEROCUENTA", _header.GetHeaderTableName("ContaNET_CatalogoSAT")))
                    query.AppendLine(String.Format("INNER JOIN {0} DET ON DET.CodigoAgrupadorSAT = ENC.CodigoAgrupSAT", _header.GetHeaderTableName("ContaNET_CodAgrupCuentasSAT")))
                    query.AppendLine(String.Format("WHERE CUENTA.NUM_DOC > 0 AND CUENTA.ORIGEN = '{0}' ", EscapeSql(origen)))
                Case "AUDITANET"
                    query.AppendLine("SELECT CAST(DET.CodAgrup AS FLOAT) AS CodigoAgrupador, DET.[Desc] AS Descripcion, DET.NUMCTA As NumeroCuenta ")
                    query.AppendLine(String.Format("FROM {0} DET ", _header.GetDetailTableName("Aud_CatalogoCuenta")))
                    ' Only the details of one catalog header take part: the first row that this
                    ' ordering returns.
                    query.AppendLine(String.Format("INNER JOIN (SELECT TOP 1 NUM_DOC FROM {0} ORDER BY ANIOSAT DESC, MESSAT DESC) ENC ON ENC.NUM_DOC = DET.NUM_DOC", _header.GetHeaderTableName("Aud_CatalogoCuenta")))
                    query.AppendLine(String.Format("INNER JOIN {0} CUENTA ON CUENTA.NUMEROCUENTA = DET.NUMCTA ", HeaderTableName))
                    query.AppendLine(String.Format("WHERE CUENTA.NUM_DOC > 0 AND CUENTA.ORIGEN = '{0}' ", EscapeSql(origen)))
            End Select

            Console.WriteLine(query.ToString())
            Return SqlHelper.ExecuteDatatable(query.ToString, ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("getCuentasTerceros : {0}", ex.Message))
        End Try
    End Function

#End Region
End Class
End Namespace
