' Reads, adds, changes and soft-deletes records of the gAduana_TasasPedimento book. The
' constructor resolves the connection string and physical table name from global configuration.
' The read methods query that table with raw SQL and keep only rows with NUM_DOC > 0, which hides
' rows that Delete has negated. The DataRow overload maps one row into a CLS_TasasPedimento_Info,
' and the Id lookup reuses it. Insert and Update pass a field list to the book functions keyed by
' BookName, not by the resolved table name.
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.DIOT

Namespace DataLayer.DIOT

Public Class CLS_TasasPedimento_DAL

#Region "Constructors"

    Public Sub New()
        ' Both values are set only when the configuration exists and has a non-empty connection
        ' string. Otherwise ConnectionString stays Nothing and HeaderTableName keeps its BookName
        ' default.
        If LORVAVEX.PROCNASA.GLOBAL.CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty(LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString) Then
            ConnectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString
            Dim m = New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA()
            ' The raw SQL in GetEntityObject and Delete uses this resolved table name.
            HeaderTableName = m.GetHeaderTableName(BookName)
        End If
    End Sub

#End Region

#Region "Properties"

    Public Const BookName As String = "gAduana_TasasPedimento"
    ''' <summary>
    ''' Defaults to BookName, so queries still have a table name when configuration is missing at
    ''' construction.
    ''' </summary>
    Public HeaderTableName As String = BookName
    Public Property ConnectionString As String

#End Region

#Region "Retrieve"

    Public Function [GetEntityObject]() As DataTable
        Try
            ' NUM_DOC > 0 excludes rows that Delete marked by negating NUM_DOC.
            Dim RecordSet As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE NUM_DOC > 0", HeaderTableName), ConnectionString)
            ' An empty result gives Nothing rather than an empty DataTable, so callers must check
            ' for Nothing.
            If RecordSet IsNot Nothing AndAlso RecordSet.Rows.Count > 0 Then
                Return RecordSet
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Dim msg As String = String.Format("CLS_TasasPedimento_DAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(msg)
            ' Every catch here logs to the console and throws a new Exception that carries only
            ' the prefixed message text.
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' The row must not be Nothing and must contain all nine columns; a missing column throws, and
    ''' that is rewrapped below. A DBNull value leaves the property at its default.
    ''' </summary>
    Public Function [GetEntityObject](Row As DataRow) As CLS_TasasPedimento_Info
        Try
            ' This throw is caught by the method's own Catch, so callers see it with the
            ' "GetEntityObject:" prefix.
            If Row Is Nothing Then Throw New Exception("No recibí los datos para llenar el objeto entidad.")
            Dim obj = New CLS_TasasPedimento_Info()
            If Row IsNot Nothing Then
                With obj
                    ' Each value comes from the row as Object and is converted implicitly to the
                    ' property type. A value that cannot convert throws and is rewrapped.
                    If Not IsDBNull(Row("Clave")) Then .Clave = Row("Clave")
                    If Not IsDBNull(Row("Patente")) Then .Patente = Row("Patente")
                    If Not IsDBNull(Row("Pedimento")) Then .Pedimento = Row("Pedimento")
                    If Not IsDBNull(Row("SeccionAduanera")) Then .SeccionAduanera = Row("SeccionAduanera")
                    If Not IsDBNull(Row("ClaveContribucion")) Then .ClaveContribucion = Row("ClaveContribucion")
                    If Not IsDBNull(Row("TasaContribucion")) Then .TasaContribucion = Row("TasaContribucion")
                    If Not IsDBNull(Row("TipoTasa")) Then .TipoTasa = Row("TipoTasa")
                    If Not IsDBNull(Row("TipoPedimento")) Then .TipoPedimento = Row("TipoPedimento")
                    If Not IsDBNull(Row("FechaPagoReal")) Then .FechaPagoReal = Row("FechaPagoReal")
                End With
            End If
            Return obj
        Catch ex As Exception
            Dim msg As String = String.Format("CLS_TasasPedimento_DAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    Public Function [GetEntityObject](Id As Int32) As CLS_TasasPedimento_Info
        Try
            ' Id is formatted straight into the SQL text. Both conditions must hold, so a zero or
            ' negative Id, such as a deleted -5, never matches.
            Dim RecordSet As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE NUM_DOC = {1} AND NUM_DOC > 0", HeaderTableName, Id), ConnectionString)
            Dim Obj As New CLS_TasasPedimento_Info
            ' Only the first matching row is mapped. With no match, the caller gets a blank
            ' CLS_TasasPedimento_Info, unlike the parameterless overload, which returns Nothing.
            If RecordSet IsNot Nothing AndAlso RecordSet.Rows.Count > 0 Then Obj = [GetEntityObject](RecordSet.Rows(0))
            Return Obj
        Catch ex As Exception
            Dim msg As String = String.Format("CLS_TasasPedimento_DAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

#End Region

#Region "Insert"

    Public Function Insert(TasasPedimentoInfo As CLS_TasasPedimento_Info) As Integer
        Try
            If TasasPedimentoInfo IsNot Nothing Then
                ' Insert and Update build the same nine fields with the same type tags. A column
                ' added to one list must be added to the other.
                Dim Header = New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)
                With TasasPedimentoInfo
                    Header.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Clave", .Clave, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.String))
                    Header.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Patente", .Patente, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.String))
                    Header.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Pedimento", .Pedimento, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.String))
                    Header.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("SeccionAduanera", .SeccionAduanera, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.String))
                    Header.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ClaveContribucion", .ClaveContribucion, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Decimal))
                    Header.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TasaContribucion", .TasaContribucion, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Decimal))
                    Header.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TipoTasa", .TipoTasa, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Decimal))
                    Header.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TipoPedimento", .TipoPedimento, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Decimal))
                    Header.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("FechaPagoReal", .FechaPagoReal, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.DateTime))

                End With
                ' The result is whatever InsertinBook returns for BookName.
                Return CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(BookName, Header, Nothing, ConnectionString)
            Else
                ' A Nothing argument lands in the Catch below and surfaces as
                ' "CLS_TasasPedimento_DAL.Insert: No recibí el parámetro correcto."
                Throw New Exception("No recibí el parámetro correcto.")
            End If
        Catch ex As Exception
            Dim msg As String = String.Format("CLS_TasasPedimento_DAL.Insert: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' The record to change is chosen by TasasPedimentoInfo.Id, not by any of the mapped fields.
    ''' </summary>
    Public Function Update(TasasPedimentoInfo As CLS_TasasPedimento_Info) As Integer
        Try
            If TasasPedimentoInfo IsNot Nothing Then
                Dim Header = New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)
                With TasasPedimentoInfo
                    Header.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Clave", .Clave, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.String))
                    Header.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Patente", .Patente, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.String))
                    Header.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Pedimento", .Pedimento, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.String))
                    Header.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("SeccionAduanera", .SeccionAduanera, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.String))
                    Header.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ClaveContribucion", .ClaveContribucion, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Decimal))
                    Header.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TasaContribucion", .TasaContribucion, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Decimal))
                    Header.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TipoTasa", .TipoTasa, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Decimal))
                    Header.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TipoPedimento", .TipoPedimento, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Decimal))
                    Header.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("FechaPagoReal", .FechaPagoReal, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.DateTime))

                End With
                ' The result is whatever UpdateinBook returns for the record whose identifier is
                ' TasasPedimentoInfo.Id.
                Return CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(BookName, Header, Nothing, TasasPedimentoInfo.Id, ConnectionString)
            Else
                Throw New Exception("No recibí el parámetro correcto.")
            End If
        Catch ex As Exception
            Dim msg As String = String.Format("CLS_TasasPedimento_DAL.Update: {0}", ex.Message)
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' This method has no Try block, so database errors reach the caller without the class prefix
    ''' or console logging.
    ''' </summary>
    Public Function Delete(Id As Int32) As Int32
        ' Deletion flips the sign of NUM_DOC, so 42 becomes -42 and every read here skips it.
        ' Calling Delete(-42) flips it back to 42. The scalar is @@RowCount from the same batch,
        ' so it is 0 when no row has that NUM_DOC. ExecuteScalar returns an Object that is
        ' converted implicitly to Int32.
        Return LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteScalar(String.Format("UPDATE {0} SET NUM_DOC = NUM_DOC * -1 WHERE NUM_DOC = {1}; SELECT @@RowCount ", HeaderTableName, Id), ConnectionString)
    End Function

#End Region

End Class

End Namespace
