' Stores, reads and deletes QR code images tied to a comprobante, using a per-book header table
' whose name is looked up by book name at each call. Inserts take a sequential document number
' from a shared counter row in dbconf_bloq, and the delete methods lower that same counter.
' Lookups go by num_doc or by the comprobante key: ComprobanteId, ComprobanteBookId and Direction.
' Two maintenance methods add the QRCode column and create or alter a report procedure over the
' same table. Most methods rethrow failures with a prefixed message, but the delete methods
' swallow them.
Imports System.Text
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

Namespace DataLayer

    Public Class CLS_QRCodeDAO
        Inherits CLS_BaseDataObject


#Region "Constants"

        ''' <summary>
        ''' Key passed to GetHeaderTableName to resolve the physical table; Insert also uses it as
        ''' the des_bloq value of the counter row, and the delete methods repeat the same text as a
        ''' literal.
        ''' </summary>
        Public Const BookName As String = "eFact_QRCode"
        ''' <summary>
        ''' Name of the procedure that VerifyQRCodeProcedure creates or alters.
        ''' </summary>
        Public Const SPComprobanteQRCode As String = "usp_RPT_GetComprobanteQRCode"
#End Region

#Region "Methods"

#Region "CRUD's"

        ''' <summary>
        ''' Deletes the row for one comprobante and decrements the counter in a single batch. It
        ''' returns 1 on success; on any exception the empty Catch falls through, so the function
        ''' returns 0, the Integer default.
        ''' </summary>
        Public Function DeleteQRCode(ComprobanteInfo As CLS_ComprobanteInfo) As Integer
            Try
                Dim tblQRCode As String = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)
                Dim strSQL As New StringBuilder

                strSQL.AppendLine(String.Format("Delete from {0} where ComprobanteId = {1} and comprobanteBookId = {2} ;", tblQRCode, ComprobanteInfo.Id, ComprobanteInfo.ComprobanteBookId))
                ' The counter is lowered by one per call, regardless of how many rows the delete
                ' removed.
                strSQL.AppendLine("Update dbconf_bloq set Fol_Act = (Fol_Act - 1) where des_bloq = 'eFact_QRCode' ")

                SqlHelper.ExecuteNonQuery(strSQL.ToString, ConnectionString)
                Return 1
            Catch ex As Exception

            End Try
        End Function

        ''' <summary>
        ''' Same batch as the overload above, taking the book and comprobante ids directly; it also
        ''' returns 0 instead of throwing on failure.
        ''' </summary>
        Public Function DeleteQRCode(BookId As Integer, Id As Integer) As Integer
            Try
                Dim tblQRCode As String = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)
                Dim strSQL As New StringBuilder

                strSQL.AppendLine(String.Format("Delete from {0} where ComprobanteId = {1} and comprobanteBookId = {2} ;", tblQRCode, Id, BookId))
                strSQL.AppendLine("Update dbconf_bloq set Fol_Act = (Fol_Act - 1) where des_bloq = 'eFact_QRCode' ")

                SqlHelper.ExecuteNonQuery(strSQL.ToString, ConnectionString)
                Return 1
            Catch ex As Exception

            End Try
        End Function

        ''' <summary>
        ''' Deletes several comprobantes of one book from a comma-separated id list. Each entry is
        ''' parsed to an integer and written back, so only integer text reaches the SQL; for
        ''' example, " 3, 7" becomes "3,7".
        ''' </summary>
        Public Function DeleteQRCode(BookId As Integer, Ids As String) As Integer
            Try
                Dim tblQRCode As String = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)
                Dim strSQL As New StringBuilder

                Dim idList As New List(Of String)
                For Each idText As String In Ids.Split(","c)
                    Dim idValue As Integer
                    If Not Integer.TryParse(idText.Trim(), idValue) Then
                        ' An empty or non-numeric entry, such as one left by a trailing comma,
                        ' raises this exception. The empty Catch below absorbs it, so nothing runs
                        ' and the method returns 0.
                        Throw New ArgumentException("Ids")
                    End If
                    idList.Add(idValue.ToString())
                Next

                strSQL.AppendLine(String.Format("Delete from {0} where ComprobanteId in ({1}) and comprobanteBookId = {2} ;", tblQRCode, String.Join(",", idList), BookId))
                strSQL.AppendLine("Update dbconf_bloq set Fol_Act = (Fol_Act - 1) where des_bloq = 'eFact_QRCode' ")

                SqlHelper.ExecuteNonQuery(strSQL.ToString, ConnectionString)
                Return 1
            Catch ex As Exception

            End Try
        End Function

        ''' <summary>
        ''' Adds a QR code row and returns the document number it was given. For example, if fol_act
        ''' is 41, the new row gets Num_doc 41, the counter becomes 42, and 41 is returned through
        ''' ExecuteScalar.
        ''' </summary>
        Public Function Insert(QRCodeInfo As CLS_QRCodeInfo) As Integer

            Dim strSQL As New StringBuilder
            Dim SqlCnn As SqlConnection = Nothing
            Dim SqlCmm As SqlCommand = Nothing

            Try

                If QRCodeInfo Is Nothing Then
                    Throw New Exception("No recibí el objeto QRCodeInfo")
                End If

                Dim tblQRCode As String = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)

                If String.IsNullOrEmpty(tblQRCode) Then
                    Throw New Exception(String.Format("No fue posible encontrar la tabla de encabezado del book {0}", tblQRCode))
                End If

                ' Used as the Usuario column value; the literal applies when there is no current
                ' user or that user's initials are empty.
                Dim iniciales As String = "LORVAVEX"
                If PROCNASA.GLOBAL.gUsuario IsNot Nothing AndAlso String.IsNullOrEmpty(PROCNASA.GLOBAL.gUsuario.Iniciales) = False Then
                    iniciales = PROCNASA.GLOBAL.gUsuario.Iniciales
                End If

                SqlCnn = New SqlConnection(ConnectionString)
                SqlCnn.Open()

                SqlCmm = New SqlCommand
                With SqlCmm
                    .Connection = SqlCnn
                    .CommandType = CommandType.Text

                    strSQL.AppendLine("declare @NextFolio int;")
                    strSQL.AppendLine("declare @Cve_bloq int;")
                    strSQL.AppendLine("begin tran")
                    ' Only an active ('A') counter row for this book is read, under an update lock
                    ' held to the commit, so a concurrent insert waits instead of reading the same
                    ' number. Its cve_bloq is reused both for the new row and for the counter update.
                    strSQL.AppendLine(String.Format("select @NextFolio = fol_act, @Cve_bloq = cve_bloq from dbconf_bloq with (updlock) where des_bloq = '{0}' and estatus = 'A';", BookName))
                    ' Each step checks @@error so a failed statement rolls back before the next
                    ' one runs.
                    strSQL.AppendLine("if @@error > 0 rollback tran;")
                    strSQL.AppendLine(String.Format("insert into {0} (Cve_bloq, Num_doc, Fha_alta, Usuario, {1}, {2}, {3}, {4}) values (@Cve_bloq, @NextFolio, getdate(), @Usuario, @ComprobanteBookId, @ComprobanteId, @Direction, @QRCode)", tblQRCode, "ComprobanteBookId", "ComprobanteId", "Direction", "QRCode"))
                    strSQL.AppendLine("if @@error > 0 rollback tran;")
                    strSQL.AppendLine("update dbconf_bloq set fol_act = @NextFolio + 1 where cve_bloq = @Cve_bloq;")
                    strSQL.AppendLine("if @@error > 0 rollback tran;")
                    strSQL.AppendLine("commit tran")
                    ' This final select supplies the scalar that the method returns.
                    strSQL.AppendLine("select @NextFolio;")

                    .CommandText = strSQL.ToString

                    ' The source-column names and sizes only matter for adapter use; here each
                    ' value is set explicitly below.
                    .Parameters.Add(New SqlParameter("@Usuario", SqlDbType.NVarChar, 50, "Usuario"))
                    .Parameters.Add(New SqlParameter("@ComprobanteBookId", SqlDbType.Float, 50, "ComprobanteBookId"))
                    .Parameters.Add(New SqlParameter("@ComprobanteId", SqlDbType.Float, 50, "ComprobanteId"))
                    .Parameters.Add(New SqlParameter("@Direction", SqlDbType.Float, 50, "Direction"))
                    .Parameters.Add(New SqlParameter("@QRCode", SqlDbType.VarBinary, Integer.MaxValue, "QRCode"))


                    .Parameters("@Usuario").Value = iniciales
                    .Parameters("@ComprobanteBookId").Value = QRCodeInfo.ComprobanteBookId
                    .Parameters("@ComprobanteId").Value = QRCodeInfo.ComprobanteId
                    .Parameters("@Direction").Value = QRCodeInfo.Direction
                    .Parameters("@QRCode").Value = QRCodeInfo.QRCode

                    Try
                        ' The scalar object is implicitly converted to the Integer return type.
                        Return .ExecuteScalar

                    Catch ex As Exception
                        ' Puts the full SQL text in the message so the failing batch can be seen;
                        ' the outer Catch then adds the method-name prefix.
                        Throw New Exception(String.Format("{2}{1}Al intentar ejecutar: {0}", strSQL.ToString(), vbCrLf, ex.Message))
                    End Try

                End With

            Catch ex As Exception
                Dim msgError As String = String.Format("CLS_QRCodeDAO.Insert: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            Finally
                ' The connection and command are closed and disposed on both success and failure;
                ' the null checks cover a failure before either was created.
                If SqlCnn IsNot Nothing Then
                    SqlCnn.Close()
                End If
                If SqlCmm IsNot Nothing Then
                    SqlCmm.Dispose()
                End If
                If SqlCnn IsNot Nothing Then
                    SqlCnn.Dispose()
                End If
            End Try


        End Function

        ''' <summary>
        ''' Rewrites the QR image and modification time of the row matching the comprobante key,
        ''' then returns that row's num_doc.
        ''' </summary>
        Public Function Update(QRCodeInfo As CLS_QRCodeInfo) As Integer
            Dim nextFolio As Integer

            Dim SqlCnn As SqlConnection = Nothing
            Dim SqlCmm As SqlCommand = Nothing
            Dim strSQL As New StringBuilder
            Try
                ' Verify Table Name, apply connection and exists
                Dim tblQRCode As String = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)

                If String.IsNullOrEmpty(tblQRCode) Then
                    Throw New Exception(String.Format("No fue posible encontrar la tabla de encabezado del book {0}", tblQRCode))
                End If

                SqlCnn = New SqlConnection(ConnectionString)
                SqlCnn.Open()
                SqlCmm = New SqlCommand
                SqlCmm.Connection = SqlCnn
                SqlCmm.CommandType = CommandType.Text
                ' The WHERE clause uses the same parameters as the SET clause, so the key columns
                ' are effectively set to their current values and only FHA_CAMBIO and QRCode
                ' change. The timestamp is local time embedded as MM/dd/yyyy HH:mm:ss text rather
                ' than a parameter.
                SqlCmm.CommandText = String.Format("UPDATE {0} SET FHA_CAMBIO = '{1}', ComprobanteBookId = @ComprobanteBookId, ComprobanteId = @ComprobanteId, Direction = @Direction, QRCode = @QRCode WHERE ComprobanteId = @ComprobanteId and ComprobanteBookId = @ComprobanteBookId and Direction = @Direction; select num_doc from {0} WHERE ComprobanteId = @ComprobanteId and ComprobanteBookId = @ComprobanteBookId and Direction = @Direction", tblQRCode,
                                                   Format(Now, "MM/dd/yyyy HH:mm:ss"))

                With SqlCmm
                    .Parameters.Add(New SqlParameter("@ComprobanteBookId", SqlDbType.Float, 50, "ComprobanteBookId"))
                    .Parameters.Add(New SqlParameter("@ComprobanteId", SqlDbType.Float, 50, "ComprobanteId"))
                    .Parameters.Add(New SqlParameter("@Direction", SqlDbType.Float, 50, "Direction"))
                    .Parameters.Add(New SqlParameter("@QRCode", SqlDbType.VarBinary, Integer.MaxValue, "QRCode"))

                    .Parameters("@ComprobanteBookId").Value = QRCodeInfo.ComprobanteBookId
                    .Parameters("@ComprobanteId").Value = QRCodeInfo.ComprobanteId
                    .Parameters("@Direction").Value = QRCodeInfo.Direction
                    .Parameters("@QRCode").Value = QRCodeInfo.QRCode
                    ' When no row matches, ExecuteScalar yields Nothing, which converts to 0, so
                    ' callers receive 0 rather than an error. With several matches, the first
                    ' num_doc is returned.
                    nextFolio = .ExecuteScalar
                End With
                Return nextFolio
            Catch ex As Exception
                Dim msgError As String = String.Format("CLS_QRCodeDAO.Update: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            Finally
                If SqlCnn IsNot Nothing Then
                    SqlCnn.Close()
                End If
                If SqlCmm IsNot Nothing Then
                    SqlCmm.Dispose()
                End If
                If SqlCnn IsNot Nothing Then
                    SqlCnn.Dispose()
                End If
            End Try
        End Function

#End Region

#Region "Build Entity Object"

        ''' <summary>
        ''' Maps one result row to a CLS_QRCodeInfo, leaving a property at its default when the
        ''' column is DBNull. The row must contain all five columns, or the indexer throws and the
        ''' exception is rethrown.
        ''' </summary>
        Private Function GetEntityObject(Row As DataRow) As CLS_QRCodeInfo
            Try
                Dim oItem As New CLS_QRCodeInfo

                If IsDBNull(Row("num_doc")) = False Then
                    oItem.Id = Row("num_doc")
                End If

                If IsDBNull(Row("ComprobanteBookId")) = False Then
                    oItem.ComprobanteBookId = Row("ComprobanteBookId")
                End If

                If IsDBNull(Row("ComprobanteId")) = False Then
                    oItem.ComprobanteId = Row("ComprobanteId")
                End If

                If IsDBNull(Row("Direction")) = False Then
                    oItem.Direction = Row("Direction")
                End If

                If IsDBNull(Row("QRCode")) = False Then
                    oItem.QRCode = Row("QRCode")
                End If

                Return oItem
            Catch ex As Exception
                Throw ex
            End Try
        End Function

#End Region

#Region "ByParameters"

        ''' <summary>
        ''' Looks up a single row by num_doc and returns Nothing when none is found. The table name
        ''' is resolved with this instance's ConnectionString, but the query runs on the global
        ''' SystemConnectionString.
        ''' </summary>
        Public Function GetEntityObject(Id As Integer) As CLS_QRCodeInfo
            Try
                Dim TableQRCode As String = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)

                Dim table As DataTable = LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("select * from {0} where {1}={2};", TableQRCode, "num_doc", Id), PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                Dim QRCodeInfo As CLS_QRCodeInfo = Nothing
                If Not table Is Nothing Then
                    If table.Rows.Count > 0 Then
                        Dim lUpRow As DataRow = table.Rows(0)
                        ' Only the first row is mapped.
                        QRCodeInfo = GetEntityObject(lUpRow)
                    End If
                End If

                Return QRCodeInfo

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Looks up by comprobante key; the enum Direction is written as its integer value. Like
        ''' the num_doc lookup, it queries through SystemConnectionString, and only the first match
        ''' is returned.
        ''' </summary>
        Public Function GetEntityObject(ComprobanteId As Integer, ComprobanteBookId As Integer, Direction As CLS_ComprobanteInfo.eCFDDirection) As CLS_QRCodeInfo
            Try
                Dim TableQRCode As String = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)

                Dim table As DataTable = LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("select * from {0} where {1}={2} and {3}={4} and {5}={6};", TableQRCode, "ComprobanteId", ComprobanteId, "ComprobanteBookId", ComprobanteBookId, "Direction", CInt(Direction)), PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                Dim QRCodeInfo As CLS_QRCodeInfo = Nothing
                If Not table Is Nothing Then
                    If table.Rows.Count > 0 Then
                        Dim lUpRow As DataRow = table.Rows(0)
                        QRCodeInfo = GetEntityObject(lUpRow)
                    End If
                End If

                Return QRCodeInfo

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Returns whether any row has this comprobante key. The batch always selects 1 or 0, so
        ''' the CInt comparison never sees a null.
        ''' </summary>
        Public Function QRCodeExists(ComprobanteId As Integer, ComprobanteBookId As Integer, Direction As Integer) As Boolean
            Try

                Dim tblQRCode As String = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)

                ' Values are formatted straight into the SQL text; all three are Integers.
                If CInt(SqlHelper.ExecuteScalar(String.Format("if exists(select num_doc from {0} where {1}={2} and {3}={4} and {5}={6}) select 1; else select 0;", tblQRCode, "ComprobanteId", ComprobanteId, "ComprobanteBookId", ComprobanteBookId, "Direction", Direction), ConnectionString)) = 1 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Dim msgError As String = String.Format("CLS_QRCodeDAO.QRCodeExists: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            End Try
        End Function

#End Region

#Region "Structure"

        ''' <summary>
        ''' Adds a QRCode column of type image to the header table when INFORMATION_SCHEMA reports
        ''' none, so repeated calls leave an existing column untouched.
        ''' </summary>
        Public Sub AlterTableFieldQRCode()

            Try

                Dim tblQRCode As String = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)

                SqlHelper.ExecuteNonQuery(String.Format("if (not exists(select top 1 data_type from INFORMATION_SCHEMA.COLUMNS where (table_name='{0}')and(column_name='{1}'))) begin      ALTER TABLE {0} ADD {1} image end", tblQRCode, "QRCode"), ConnectionString)

            Catch ex As Exception
                Throw ex
            End Try

        End Sub

        ''' <summary>
        ''' Creates the report procedure if it does not exist, or replaces its body if it does, so
        ''' the procedure always reads from the currently resolved header table.
        ''' </summary>
        Public Function VerifyQRCodeProcedure() As Boolean
            Try

                Dim tblQRCode As String = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)
                Dim ActionProcedure As String = ""

                ' CREATE fails on an existing procedure and ALTER fails on a missing one, so this
                ' check decides which keyword the generated text uses.
                If SqlHelper.StoreProcedureExists(SPComprobanteQRCode) Then
                    ActionProcedure = "ALTER"
                Else
                    ActionProcedure = "CREATE"
                End If

                Dim SQL As New StringBuilder

                With SQL
                    .AppendLine(String.Format("{0} PROCEDURE [dbo].[{1}]", ActionProcedure, SPComprobanteQRCode))
                    .AppendLine("@ComprobanteId int, @ComprobanteBookId int, @Direction int" & vbTab)
                    .AppendLine("AS")
                    .AppendLine("BEGIN")
                    .AppendLine("SET NOCOUNT ON;")
                    .AppendLine("")
                    ' The procedure returns only the key columns and the image, filtered by the
                    ' same three-part key used elsewhere in this class.
                    .AppendLine(String.Format("select ComprobanteId, ComprobanteBookId, Direction, QRCode from {0}", tblQRCode))
                    .AppendLine("where ComprobanteId = @ComprobanteId and ComprobanteBookId = @ComprobanteBookId and Direction = @Direction;")
                    .AppendLine("End")
                End With

                ' Executed on SystemConnectionString, while the existence check goes through
                ' SqlHelper.
                LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteNonQuery(SQL.ToString, PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                ' Success always yields True; failures are rethrown rather than reported as False.
                Return True
            Catch ex As Exception
                Dim msgError As String = String.Format("CLS_QRCodeDAO.VerifyQRCodeProcedure: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            End Try
        End Function


#End Region


#End Region

    End Class

End Namespace
