' Reads and writes customs guarantee account records kept in the eBOOK book named by BookName.
' Both SELECT queries and Delete build raw SQL against HeaderTableName through SqlHelper, while
' Insert and Update hand a typed field list to the book functions under BookName. Rows are mapped
' into CLS_CuentasAduanerasGarantia_Info by the DataRow overload, which the Id overload reuses.
' Delete negates NUM_DOC instead of removing the row, and both queries filter NUM_DOC > 0, so
' deleted records drop out of every read. Failures are rethrown as a plain Exception whose message
' is prefixed with the class and method name.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.DIOT
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess

Namespace DataLayer.DIOT
    Public Class CLS_CuentasAduanerasGarantia_DAL

        ''' <summary>
        ''' Logical book identifier passed to InsertinBook and UpdateinBook; the reads and Delete
        ''' use HeaderTableName instead.
        ''' </summary>
        Public Const BookName As String = "gAduana_CuentasAduanerasGarantia"

        ''' <summary>
        ''' Starts equal to BookName and is replaced in the constructor only when a system
        ''' connection string is configured; it is formatted straight into every SQL statement here.
        ''' </summary>
        Public HeaderTableName As String = BookName

        Private m_ConnectionString As String
        ''' <summary>
        ''' Used by every SqlHelper call and book function in this class; stays Nothing unless the
        ''' constructor finds a configured connection string or a caller sets it.
        ''' </summary>
        Public Property ConnectionString As String
            Get
                Return Me.m_ConnectionString
            End Get
            Set(ByVal value As String)
                Me.m_ConnectionString = value
            End Set
        End Property

        Public Sub New()
            ' Both checks guard the lookup below; if CONFIG is Nothing or its connection string is
            ' empty, ConnectionString stays unset and HeaderTableName keeps the BookName default.
            If [GLOBAL].CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                ConnectionString = [GLOBAL].CONFIG.SystemConnectionString

                ' CLS_MAESTRA maps the logical book name to the header table actually queried.
                Dim clsEntidad As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
                HeaderTableName = clsEntidad.GetHeaderTableName(BookName)
            End If
        End Sub

        ''' <summary>
        ''' Returns every active row, or Nothing when there are none, so callers must test for
        ''' Nothing rather than for an empty table.
        ''' </summary>
        Public Function GetEntityObject() As DataTable

            Try

                ' NUM_DOC > 0 hides rows soft-deleted by Delete, e.g. document 7 becomes -7 and no
                ' longer appears.
                Dim dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE NUM_DOC > 0", HeaderTableName), ConnectionString)

                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    Return dt
                Else
                    Return Nothing
                End If

            Catch ex As Exception
                ' The new exception carries only the prefixed message text, and the message is
                ' also written to the console.
                Dim message As String = String.Format("CLS_CuentasAduanerasGarantia_DAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try


        End Function

        ''' <summary>
        ''' Copies one row into a new Info; a DBNull column is skipped and leaves that property at
        ''' the Info's default, and a column absent from the row's table makes Row.Item throw, which
        ''' ends in the Catch below.
        ''' </summary>
        Public Function GetEntityObject(ByVal Row As DataRow) As CLS_CuentasAduanerasGarantia_Info

            Try

                ' A missing row becomes an exception here so it is reported with the same method
                ' prefix as other failures.
                If Row Is Nothing Then Throw New Exception("No recibí los datos para llenar el objeto entidad.")

                Dim objCuentasAduanerasGarantia_Info As New CLS_CuentasAduanerasGarantia_Info

                If Row IsNot Nothing Then

                    With objCuentasAduanerasGarantia_Info

                        ' Text columns are read with CStr, while the numeric ones below use CDbl
                        ' and the dates CDate; a stored value that cannot convert raises an
                        ' exception handled by the Catch.
                        If Not IsDBNull(Row.Item("Clave")) Then objCuentasAduanerasGarantia_Info.Clave = CStr(Row.Item("Clave"))
                        If Not IsDBNull(Row.Item("Patente")) Then objCuentasAduanerasGarantia_Info.Patente = CStr(Row.Item("Patente"))
                        If Not IsDBNull(Row.Item("Pedimento")) Then objCuentasAduanerasGarantia_Info.Pedimento = CStr(Row.Item("Pedimento"))
                        If Not IsDBNull(Row.Item("SeccionAduanera")) Then objCuentasAduanerasGarantia_Info.SeccionAduanera = CStr(Row.Item("SeccionAduanera"))
                        If Not IsDBNull(Row.Item("Fraccion")) Then objCuentasAduanerasGarantia_Info.Fraccion = CStr(Row.Item("Fraccion"))
                        If Not IsDBNull(Row.Item("SecuenciaFraccion")) Then objCuentasAduanerasGarantia_Info.SecuenciaFraccion = CDbl(Row.Item("SecuenciaFraccion"))
                        If Not IsDBNull(Row.Item("InstitucionEmisora")) Then objCuentasAduanerasGarantia_Info.InstitucionEmisora = CStr(Row.Item("InstitucionEmisora"))
                        If Not IsDBNull(Row.Item("NumeroCuenta")) Then objCuentasAduanerasGarantia_Info.NumeroCuenta = CStr(Row.Item("NumeroCuenta"))
                        If Not IsDBNull(Row.Item("FolioConstancia")) Then objCuentasAduanerasGarantia_Info.FolioConstancia = CStr(Row.Item("FolioConstancia"))
                        If Not IsDBNull(Row.Item("FechaConstancia")) Then objCuentasAduanerasGarantia_Info.FechaConstancia = CDate(Row.Item("FechaConstancia"))
                        If Not IsDBNull(Row.Item("ClaveGarantia")) Then objCuentasAduanerasGarantia_Info.ClaveGarantia = CDbl(Row.Item("ClaveGarantia"))
                        If Not IsDBNull(Row.Item("ValorUnitarioTitulo")) Then objCuentasAduanerasGarantia_Info.ValorUnitarioTitulo = CDbl(Row.Item("ValorUnitarioTitulo"))
                        If Not IsDBNull(Row.Item("TotalGarantia")) Then objCuentasAduanerasGarantia_Info.TotalGarantia = CDbl(Row.Item("TotalGarantia"))
                        If Not IsDBNull(Row.Item("CantidadUnidadesMedida")) Then objCuentasAduanerasGarantia_Info.CantidadUnidadesMedida = CDbl(Row.Item("CantidadUnidadesMedida"))
                        If Not IsDBNull(Row.Item("TitulosAsignados")) Then objCuentasAduanerasGarantia_Info.TitulosAsignados = CDbl(Row.Item("TitulosAsignados"))
                        If Not IsDBNull(Row.Item("FechaPagoReal")) Then objCuentasAduanerasGarantia_Info.FechaPagoReal = CDate(Row.Item("FechaPagoReal"))

                    End With

                End If


                Return objCuentasAduanerasGarantia_Info

            Catch ex As Exception
                Dim message As String = String.Format("CLS_CuentasAduanerasGarantia_DAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try


        End Function

        ''' <summary>
        ''' Unlike the table overload, a miss returns a new empty Info instead of Nothing, so an Id
        ''' of 0, a negative Id or an unknown Id all yield a blank object.
        ''' </summary>
        Public Function GetEntityObject(ByVal Id As Integer) As CLS_CuentasAduanerasGarantia_Info

            Try

                ' Id is an Integer, so only digits and a sign reach the SQL text; the extra
                ' NUM_DOC > 0 means asking for -7 returns nothing even though a deleted document 7
                ' is stored as -7.
                Dim dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE NUM_DOC = {1} AND NUM_DOC > 0", HeaderTableName, Id), ConnectionString)

                Dim ObjectInfo As New CLS_CuentasAduanerasGarantia_Info

                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then

                    ' Only the first matching row is mapped; any further rows with the same
                    ' NUM_DOC are ignored.
                    ObjectInfo = GetEntityObject(dt.Rows(0))

                End If

                Return ObjectInfo

            Catch ex As Exception
                Dim message As String = String.Format("CLS_CuentasAduanerasGarantia_DAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try


        End Function

        ''' <summary>
        ''' Builds a name, value and type entry for each column and passes the list to InsertinBook,
        ''' returning the integer it gives back.
        ''' </summary>
        Public Function Insert(ByVal CuentasAduanerasGarantiaInfo As CLS_CuentasAduanerasGarantia_Info) As Integer

            Try

                ' Rejected up front so the With block below never dereferences Nothing.
                If CuentasAduanerasGarantiaInfo Is Nothing Then Throw New Exception("No recibí el parámetro correcto.")

                Dim FieldsTable As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)


                With CuentasAduanerasGarantiaInfo

                    ' Clave, Patente, Pedimento and SeccionAduanera are tagged String while the
                    ' longer text fields below are tagged Memo; Update repeats the same list, so a
                    ' column change must be made in both.
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Clave", .Clave, ModEnums.FieldType.String))
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Patente", .Patente, ModEnums.FieldType.String))
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Pedimento", .Pedimento, ModEnums.FieldType.String))
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("SeccionAduanera", .SeccionAduanera, ModEnums.FieldType.String))
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Fraccion", .Fraccion, ModEnums.FieldType.Memo))
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("SecuenciaFraccion", .SecuenciaFraccion, ModEnums.FieldType.Numeric))
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("InstitucionEmisora", .InstitucionEmisora, ModEnums.FieldType.Memo))
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NumeroCuenta", .NumeroCuenta, ModEnums.FieldType.Memo))
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("FolioConstancia", .FolioConstancia, ModEnums.FieldType.Memo))
                    ' Dates are passed as the Info's values as they stand, so a property never set
                    ' from a row keeps its default value and that is what gets written.
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("FechaConstancia", .FechaConstancia, ModEnums.FieldType.DateTime))
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ClaveGarantia", .ClaveGarantia, ModEnums.FieldType.Numeric))
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ValorUnitarioTitulo", .ValorUnitarioTitulo, ModEnums.FieldType.Numeric))
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TotalGarantia", .TotalGarantia, ModEnums.FieldType.Numeric))
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CantidadUnidadesMedida", .CantidadUnidadesMedida, ModEnums.FieldType.Numeric))
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TitulosAsignados", .TitulosAsignados, ModEnums.FieldType.Numeric))
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("FechaPagoReal", .FechaPagoReal, ModEnums.FieldType.DateTime))


                End With

                ' Passes BookName, not HeaderTableName, and Nothing as the third argument.
                Dim IdDocumento As Integer = CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(BookName, FieldsTable, Nothing, ConnectionString)

                Return IdDocumento

            Catch ex As Exception
                Dim message As String = String.Format("CLS_CuentasAduanerasGarantia_DAL.Insert: {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try

        End Function


        ''' <summary>
        ''' Sends the same column list as Insert to UpdateinBook, selecting the record by the Info's
        ''' Id, and returns the integer UpdateinBook gives back.
        ''' </summary>
        Public Function Update(ByVal CuentasAduanerasGarantiaInfo As CLS_CuentasAduanerasGarantia_Info) As Integer

            Try

                ' Checked before the field list is built, since Id is read from the same object
                ' further down.
                If CuentasAduanerasGarantiaInfo Is Nothing Then Throw New Exception("No recibí el parámetro correcto.")

                Dim FieldsTable As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)


                With CuentasAduanerasGarantiaInfo

                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Clave", .Clave, ModEnums.FieldType.String))
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Patente", .Patente, ModEnums.FieldType.String))
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Pedimento", .Pedimento, ModEnums.FieldType.String))
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("SeccionAduanera", .SeccionAduanera, ModEnums.FieldType.String))
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Fraccion", .Fraccion, ModEnums.FieldType.Memo))
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("SecuenciaFraccion", .SecuenciaFraccion, ModEnums.FieldType.Numeric))
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("InstitucionEmisora", .InstitucionEmisora, ModEnums.FieldType.Memo))
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NumeroCuenta", .NumeroCuenta, ModEnums.FieldType.Memo))
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("FolioConstancia", .FolioConstancia, ModEnums.FieldType.Memo))
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("FechaConstancia", .FechaConstancia, ModEnums.FieldType.DateTime))
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ClaveGarantia", .ClaveGarantia, ModEnums.FieldType.Numeric))
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ValorUnitarioTitulo", .ValorUnitarioTitulo, ModEnums.FieldType.Numeric))
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TotalGarantia", .TotalGarantia, ModEnums.FieldType.Numeric))
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CantidadUnidadesMedida", .CantidadUnidadesMedida, ModEnums.FieldType.Numeric))
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TitulosAsignados", .TitulosAsignados, ModEnums.FieldType.Numeric))
                    FieldsTable.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("FechaPagoReal", .FechaPagoReal, ModEnums.FieldType.DateTime))


                End With


                ' The Info's Id selects the record, so an Info built by the Id lookup after a miss
                ' carries whatever Id an empty Info holds.
                Dim IdDocumento As Integer = CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(BookName, FieldsTable, Nothing, CuentasAduanerasGarantiaInfo.Id, ConnectionString)

                Return IdDocumento

            Catch ex As Exception
                Dim message As String = String.Format("CLS_CuentasAduanerasGarantia_DAL.Update: {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try

        End Function


        ''' <summary>
        ''' Soft-deletes by flipping the sign of NUM_DOC, so the row stays in the table but both
        ''' queries skip it; this method has no Try block, so database errors reach the caller
        ''' unwrapped.
        ''' </summary>
        Public Function Delete(ByVal Id As Integer) As Integer

            ' The SELECT @@RowCount in the same batch reports rows touched by the UPDATE, 1 for an
            ' existing document and 0 when none matches; calling Delete(-7) on deleted document 7
            ' turns -7 back into 7 and makes it visible again.
            Dim rows As Integer = CInt(SqlHelper.ExecuteScalar(String.Format("UPDATE {0} SET NUM_DOC = NUM_DOC * -1 WHERE NUM_DOC = {1}; SELECT @@RowCount ", HeaderTableName, Id), ConnectionString))
            Return rows

        End Function

    End Class
End Namespace
