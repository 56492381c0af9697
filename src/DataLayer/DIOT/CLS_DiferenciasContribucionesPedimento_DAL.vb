Option Strict Off

Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.DIOT
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA

Namespace DataLayer.DIOT
''' <summary>
''' Reads, inserts, updates and soft-deletes customs contribution-difference records for one book
''' table, and maps its rows to CLS_DiferenciasContribucionesPedimento_Info. A record counts as live
''' only while NUM_DOC is positive: Delete negates it, and every read filters on NUM_DOC &gt; 0.
''' Reads and Delete use the resolved HeaderTableName, while Insert and Update pass the logical
''' BookName to the shared book functions.
''' </summary>
Public Class CLS_DiferenciasContribucionesPedimento_DAL
#Region "Public Constants"
    Public Const BookName As String = "gAduana_DiferenciasContribucionesPedimento"
#End Region

#Region "Public Variables"
    ''' <summary>
    ''' Starts as the logical book name; the constructor replaces it with the physical header table
    ''' name when a system configuration is available.
    ''' </summary>
    Public HeaderTableName As String = BookName
#End Region

#Region "Private Variables"
    Private m_ConnectionString As String
#End Region

#Region "Public Properties"
    Public Property ConnectionString As String
        Set(value As String)
            m_ConnectionString = value
        End Set
        Get
            Return m_ConnectionString
        End Get
    End Property
#End Region

#Region "Constructors"
    Public Sub New()
        ' Both the connection string and the table-name lookup depend on the global configuration.
        ' Without it, ConnectionString stays Nothing and HeaderTableName keeps the book name.
        If Not LORVAVEX.PROCNASA.GLOBAL.CONFIG Is Nothing AndAlso Not String.IsNullOrEmpty(LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString) Then
            ConnectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString

            Dim oMaestraDAL As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            HeaderTableName = oMaestraDAL.GetHeaderTableName(BookName)
        End If
    End Sub
#End Region

#Region "Get Functions"
    Public Function GetEntityObject() As DataTable
        Try
            Dim sSQL As String
            Dim dt As DataTable

            ' Filtering on NUM_DOC > 0 hides rows that Delete has marked by negating their key.
            sSQL = String.Format("SELECT * FROM {0} WHERE NUM_DOC > 0", HeaderTableName)
            dt = SqlHelper.ExecuteDatatable(sSQL, ConnectionString)
            ' An empty result returns Nothing rather than an empty table, so callers must check
            ' for Nothing before reading Rows.
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Return dt
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Dim sMessage = String.Format("CLS_DiferenciasContribucionesPedimento_DAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(sMessage)
            Throw New Exception(sMessage)
        End Try
    End Function

    ''' <summary>
    ''' Columns are read by name, so a row without any of these columns throws. A DBNull column
    ''' leaves the matching property at its default. CInt, CDbl and CDate throw if the stored value
    ''' cannot be converted, and the error is reported with this method's prefix.
    ''' </summary>
    Public Function GetEntityObject(Row As DataRow) As CLS_DiferenciasContribucionesPedimento_Info
        Try
            If Row Is Nothing Then Throw New Exception("No recibí los datos para llenar el objeto entidad.")

            Dim oDiferenciasContribucionesPedimento As New CLS_DiferenciasContribucionesPedimento_Info

            If Not Row Is Nothing Then
                With oDiferenciasContribucionesPedimento
                    If Not IsDBNull(Row("NUM_DOC")) Then .Id = CInt(Row("NUM_DOC"))
                    If Not IsDBNull(Row("Clave")) Then .Clave = CType(Row("Clave"), String)
                    If Not IsDBNull(Row("Patente")) Then .Patente = CType(Row("Patente"), String)
                    If Not IsDBNull(Row("Pedimento")) Then .Pedimento = CType(Row("Pedimento"), String)
                    If Not IsDBNull(Row("SeccionAduanera")) Then .SeccionAduanera = CType(Row("SeccionAduanera"), String)
                    If Not IsDBNull(Row("ClaveContribucion")) Then .ClaveContribucion = CDbl(Row("ClaveContribucion"))
                    If Not IsDBNull(Row("FormaPago")) Then .FormaPago = CDbl(Row("FormaPago"))
                    If Not IsDBNull(Row("ImportePago")) Then .ImportePago = CDbl(Row("ImportePago"))
                    If Not IsDBNull(Row("TipoPedimento")) Then .TipoPedimento = CType(Row("TipoPedimento"), String)
                    If Not IsDBNull(Row("FechaPagoReal")) Then .FechaPagoReal = CDate(Row("FechaPagoReal"))
                End With
            End If

            Return oDiferenciasContribucionesPedimento
        Catch ex As Exception
            Dim sMessage = String.Format("CLS_DiferenciasContribucionesPedimento_DAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(sMessage)
            Throw New Exception(sMessage)
        End Try
    End Function

    Public Function GetEntityObject(Id As Integer) As CLS_DiferenciasContribucionesPedimento_Info
        Try
            Dim sSQL As String
            Dim oDiferenciasContribucionesPedimento As New CLS_DiferenciasContribucionesPedimento_Info
            Dim dt As DataTable

            ' The Id is formatted as an integer, so no quoting is needed. A deleted record has a
            ' negative key and does not match. For example, a deleted record 5 is stored as -5, so
            ' Id 5 returns no row.
            sSQL = String.Format("SELECT * FROM {0} WHERE NUM_DOC = {1} AND NUM_DOC > 0", HeaderTableName, Id)
            dt = SqlHelper.ExecuteDatatable(sSQL, ConnectionString)
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                oDiferenciasContribucionesPedimento = GetEntityObject(dt.Rows(0))
            End If

            ' When no row matches, a new, default-filled info object is returned, not Nothing, so
            ' callers can't use a Nothing check to detect a missing record.
            Return oDiferenciasContribucionesPedimento
        Catch ex As Exception
            Dim sMessage = String.Format("CLS_DiferenciasContribucionesPedimento_DAL.GetEntityObject: {0}", ex.Message)
            Console.WriteLine(sMessage)
            Throw New Exception(sMessage)
        End Try
    End Function
#End Region

#Region "Insert, Update, Delete Functions"
    ''' <summary>
    ''' Each property is paired with a column name and a FieldType tag, and InsertinBook uses these
    ''' to write the row. Numbers and the date are turned into strings with CStr, which follows the
    ''' current culture's formatting. A Nothing argument throws inside the Try, so its message also
    ''' gains the Insert prefix.
    ''' </summary>
    Public Function Insert(DiferenciasContribucionesPedimentoInfo As CLS_DiferenciasContribucionesPedimento_Info) As Integer
        Try
            If Not DiferenciasContribucionesPedimentoInfo Is Nothing Then
                Dim ofieldvalues As New List(Of CLS_FieldValues)

                With DiferenciasContribucionesPedimentoInfo
                    'De la entidad
                    ofieldvalues.Add(New CLS_FieldValues("Clave", .Clave, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Normal))
                    ofieldvalues.Add(New CLS_FieldValues("Patente", .Patente, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Normal))
                    ofieldvalues.Add(New CLS_FieldValues("Pedimento", .Pedimento, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Normal))
                    ofieldvalues.Add(New CLS_FieldValues("SeccionAduanera", .SeccionAduanera, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Normal))
                    ofieldvalues.Add(New CLS_FieldValues("ClaveContribucion", CStr(.ClaveContribucion), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numerico))
                    ofieldvalues.Add(New CLS_FieldValues("FormaPago", CStr(.FormaPago), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numerico))
                    ofieldvalues.Add(New CLS_FieldValues("ImportePago", CStr(.ImportePago), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numerico))
                    ofieldvalues.Add(New CLS_FieldValues("TipoPedimento", .TipoPedimento, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Texto))
                    ofieldvalues.Add(New CLS_FieldValues("FechaPagoReal", CStr(.FechaPagoReal), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Fecha))
                End With

                '¡Agregar la entidad a la bitacora!
                Return CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(BookName, ofieldvalues, Nothing, ConnectionString)
            Else
                Throw New Exception("No recibí el parámetro correcto.")
            End If
        Catch ex As Exception
            Dim sMessage = String.Format("CLS_DiferenciasContribucionesPedimento_DAL.Insert: {0}", ex.Message)
            Console.WriteLine(sMessage)
            Throw New Exception(sMessage)
        End Try
    End Function

    ''' <summary>
    ''' The field list must match Insert column for column. The record to change is identified by
    ''' the info object's Id, which is passed separately from the field values.
    ''' </summary>
    Public Function Update(DiferenciasContribucionesPedimentoInfo As CLS_DiferenciasContribucionesPedimento_Info) As Integer
        Try
            If Not DiferenciasContribucionesPedimentoInfo Is Nothing Then
                Dim ofieldvalues As New List(Of CLS_FieldValues)

                With DiferenciasContribucionesPedimentoInfo
                    'De la entidad
                    ofieldvalues.Add(New CLS_FieldValues("Clave", .Clave, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Normal))
                    ofieldvalues.Add(New CLS_FieldValues("Patente", .Patente, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Normal))
                    ofieldvalues.Add(New CLS_FieldValues("Pedimento", .Pedimento, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Normal))
                    ofieldvalues.Add(New CLS_FieldValues("SeccionAduanera", .SeccionAduanera, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Normal))
                    ofieldvalues.Add(New CLS_FieldValues("ClaveContribucion", CStr(.ClaveContribucion), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numerico))
                    ofieldvalues.Add(New CLS_FieldValues("FormaPago", CStr(.FormaPago), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numerico))
                    ofieldvalues.Add(New CLS_FieldValues("ImportePago", CStr(.ImportePago), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numerico))
                    ofieldvalues.Add(New CLS_FieldValues("TipoPedimento", .TipoPedimento, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Texto))
                    ofieldvalues.Add(New CLS_FieldValues("FechaPagoReal", CStr(.FechaPagoReal), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Fecha))
                End With

                '¡Agregar la entidad a la bitacora!
                Return CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(BookName, ofieldvalues, Nothing, DiferenciasContribucionesPedimentoInfo.Id, ConnectionString)
            Else
                Throw New Exception("No recibí el parámetro correcto.")
            End If
        Catch ex As Exception
            Dim sMessage = String.Format("CLS_DiferenciasContribucionesPedimento_DAL.Update: {0}", ex.Message)
            Console.WriteLine(sMessage)
            Throw New Exception(sMessage)
        End Try
    End Function

    Public Function Delete(Id As Integer) As Integer
        ' This soft delete multiplies the key by -1, so NUM_DOC 12 becomes -12 and drops out of
        ' every read above. @@RowCount returns the number of rows the UPDATE changed: 0 when no
        ' row has that key. Passing the negative key of a deleted row flips it back to positive.
        Dim sSQL As String = String.Format("UPDATE {0} SET NUM_DOC = NUM_DOC * -1 WHERE NUM_DOC = {1}; SELECT @@RowCount ", HeaderTableName, Id)
        ' There is no Try here, so database errors reach the caller unwrapped. With Option Strict
        ' Off, the scalar is converted to Integer at run time.
        Return SqlHelper.ExecuteScalar(sSQL, ConnectionString)
    End Function
#End Region
End Class
End Namespace
