' Reads, writes and soft-deletes the rows of one stored book in a SQL database, moving data
' between table rows and CLS_ContribucionesPedimento_Info objects. The constructor resolves the
' connection string and the physical table name once, and every later call depends on both. Reads
' query the resolved HeaderTableName directly and pass each row through the DataRow overload of
' GetEntityObject. Inserts and updates instead hand the book name and a list of field values to
' the shared Functions helpers. Rows are deleted by negating NUM_DOC, and every read keeps only
' rows whose NUM_DOC is positive, so a deleted row disappears from all three reads.
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.DIOT
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer

Namespace DataLayer.DIOT

    ''' <summary>
    ''' Módulo Para Acceso a los Datos de la ContribucionesPedimento
    ''' </summary>
    Public Class CLS_ContribucionesPedimento_DAL

#Region " Properties "


        ''' <summary>
        ''' Cadena de Conexión a la BD
        ''' </summary>
        Public Property ConnectionString As String


        ''' <summary>
        ''' Logical book name. Insert and Update pass it to the shared helpers as is, while reads
        ''' use the table name resolved from it.
        ''' </summary>
        Public Const BookName As String = "gAduana_ContribucionesPedimento"

        ''' <summary>
        ''' Starts out equal to BookName and is replaced in the constructor only when a system
        ''' configuration is present.
        ''' </summary>
        Public HeaderTableName As String = BookName

#End Region

        Public Sub New()
            ' Without a configuration or with an empty connection string, ConnectionString stays
            ' Nothing and HeaderTableName keeps the book name, so later queries run against that
            ' name with no connection string.
            If PROCNASA.GLOBAL.CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty(PROCNASA.GLOBAL.CONFIG.SystemConnectionString) Then
                ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString
                ' Asks the master catalogue for the physical table that backs the book, and the
                ' Select and Delete SQL is built from that name.
                Dim _maestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
                HeaderTableName = _maestra.GetHeaderTableName(BookName)
            End If

        End Sub

#Region " Select "
        ''' <summary>
        ''' Recupera todas las ContribucionesPedimento
        ''' </summary>
        Public Function GetEntityObject() As DataTable
            Try

                Dim _dt As DataTable

                ' The NUM_DOC > 0 filter leaves out rows that Delete has marked with a negative
                ' number.
                _dt = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE NUM_DOC > 0", HeaderTableName),
                                                 ConnectionString)

                ' An empty result comes back as Nothing rather than as an empty table, so callers
                ' must test for Nothing before reading Rows.
                If _dt Is Nothing OrElse _dt.Rows.Count <= 0 Then
                    Return Nothing
                Else
                    Return _dt
                End If

            Catch ex As Exception
                ' Every catch in this class writes the message to the console and throws a plain
                ' Exception. That exception carries only the method-prefixed message text, not the
                ' original exception type.
                Dim _msg As String = String.Format("CLS_ContribucionesPedimento_DAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(_msg)
                Throw New Exception(_msg)
            End Try

        End Function


        ''' <summary>
        '''  Recupera ENTITY OBJECT a partir de un DataRow
        ''' </summary>
        ''' <param name="Row"> DataRow con la información de los campos del ENTITY</param>
        Public Function GetEntityObject(ByVal Row As DataRow) As CLS_ContribucionesPedimento_Info
            Try

                ' Column values are read by name below, so the row must come from a table that has
                ' all nine columns, or Row.Item throws and the catch rewraps the error.
                If Row Is Nothing Then
                    Throw New Exception("No recibí los datos para llenar el objeto entidad.")
                End If

                Dim _ContribucionesPedimentoInfo As New CLS_ContribucionesPedimento_Info

                If Row IsNot Nothing Then

                    With _ContribucionesPedimentoInfo

                        ' A DBNull column is skipped and leaves the property at its default value.
                        ' A non-null value of an incompatible type makes CType throw.
                        If Not IsDBNull(Row.Item("Clave")) Then .Clave = CType(Row.Item("Clave"), String)
                        If Not IsDBNull(Row.Item("Patente")) Then .Patente = CType(Row.Item("Patente"), String)
                        If Not IsDBNull(Row.Item("Pedimento")) Then .Pedimento = CType(Row.Item("Pedimento"), String)
                        If Not IsDBNull(Row.Item("SeccionAduanera")) Then .SeccionAduanera = CType(Row.Item("SeccionAduanera"), String)
                        ' These four numeric columns are read as Double, and Insert and Update
                        ' send them back with the Numericos field type.
                        If Not IsDBNull(Row.Item("ClaveContribucion")) Then .ClaveContribucion = CType(Row.Item("ClaveContribucion"), Double)
                        If Not IsDBNull(Row.Item("FormaPago")) Then .FormaPago = CType(Row.Item("FormaPago"), Double)
                        If Not IsDBNull(Row.Item("ImportePago")) Then .ImportePago = CType(Row.Item("ImportePago"), Double)
                        If Not IsDBNull(Row.Item("TipoPedimento")) Then .TipoPedimento = CType(Row.Item("TipoPedimento"), Double)
                        If Not IsDBNull(Row.Item("FechaPagoReal")) Then .FechaPagoReal = CType(Row.Item("FechaPagoReal"), Date)


                    End With

                End If
                Return _ContribucionesPedimentoInfo

            Catch ex As Exception
                ' When the call comes from the Id overload, this prefix is added again there, so
                ' the message reads "CLS_ContribucionesPedimento_DAL.GetEntityObject:
                ' CLS_ContribucionesPedimento_DAL.GetEntityObject: ...".
                Dim _msg As String = String.Format("CLS_ContribucionesPedimento_DAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(_msg)
                Throw New Exception(_msg)
            End Try

        End Function


        ''' <summary>
        '''  Recupera ENTITY OBJECT dado el Id del Registro
        ''' </summary>
        ''' <param name="Id"> Identificador del registro </param>
        Public Function GetEntityObject(ByVal Id As Int32) As CLS_ContribucionesPedimento_Info

            Try

                ' A soft-deleted record cannot be loaded by its old Id. For example, after
                ' Delete(15) the row holds NUM_DOC = -15, and this query for NUM_DOC = 15 returns
                ' no rows.
                Dim dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE NUM_DOC = {1} AND NUM_DOC > 0", HeaderTableName, Id), ConnectionString)

                ' If no row matches, this blank object is returned instead of Nothing, so callers
                ' can't tell a missing record from an empty one by a null check.
                Dim _ContribucionesPedimentoInfo As New CLS_ContribucionesPedimento_Info

                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    ' Only the first row is mapped, even if several rows share the same NUM_DOC.
                    _ContribucionesPedimentoInfo = GetEntityObject(dt.Rows(0))
                End If

                Return _ContribucionesPedimentoInfo

            Catch ex As Exception
                Dim _msg As String = String.Format("CLS_ContribucionesPedimento_DAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(_msg)
                Throw New Exception(_msg)
            End Try

        End Function
#End Region

#Region " Insert "

        ''' <summary>
        '''  Inserta el Registro
        ''' </summary>
        ''' <param name="ContribucionesPedimentoInfo"> Entity a Insertar </param>
        Public Function Insert(ByVal ContribucionesPedimentoInfo As CLS_ContribucionesPedimento_Info) As Int32
            Dim _result As Int32
            Try

                If ContribucionesPedimentoInfo Is Nothing Then
                    Throw New Exception("No recibí el parámetro correcto.")
                End If

                ' Column names and field types here must stay in step with the column names read
                ' in GetEntityObject(Row) and with the list built in Update.
                Dim _FieldValues As List(Of CLS_FieldValues) = New List(Of CLS_FieldValues)

                With ContribucionesPedimentoInfo

                    _FieldValues.Add(New CLS_FieldValues("Clave", .Clave, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Caracteres))
                    _FieldValues.Add(New CLS_FieldValues("Patente", .Patente, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Caracteres))
                    _FieldValues.Add(New CLS_FieldValues("Pedimento", .Pedimento, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Caracteres))
                    _FieldValues.Add(New CLS_FieldValues("SeccionAduanera", .SeccionAduanera, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Caracteres))
                    _FieldValues.Add(New CLS_FieldValues("ClaveContribucion", .ClaveContribucion, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numericos))
                    _FieldValues.Add(New CLS_FieldValues("FormaPago", .FormaPago, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numericos))
                    _FieldValues.Add(New CLS_FieldValues("ImportePago", .ImportePago, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numericos))
                    _FieldValues.Add(New CLS_FieldValues("TipoPedimento", .TipoPedimento, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numericos))
                    ' The date goes out with the Texto field type, not Caracteres like the other
                    ' string fields, so conversion of the value is left to the shared helper.
                    _FieldValues.Add(New CLS_FieldValues("FechaPagoReal", .FechaPagoReal, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Texto))


                End With

                ' No Id is passed here, unlike in Update. The helper's return value is handed back
                ' unchanged to the caller.
                _result = Functions.InsertinBook(BookName, _FieldValues, Nothing, ConnectionString)


            Catch ex As Exception
                Dim _msg As String = String.Format("CLS_ContribucionesPedimento_DAL.Insert: {0}", ex.Message)
                Console.WriteLine(_msg)
                Throw New Exception(_msg)
            End Try
            Return _result
        End Function
#End Region

#Region " Update "

        ''' <summary>
        '''  Actualiza Datos del Registro
        ''' </summary>
        ''' <param name="ContribucionesPedimentoInfo"> Entity a Actualizar </param>
        Public Function Update(ByVal ContribucionesPedimentoInfo As CLS_ContribucionesPedimento_Info) As Int32
            Dim _result As Int32
            Try

                If ContribucionesPedimentoInfo Is Nothing Then
                    Throw New Exception("No recibí el parámetro correcto.")
                End If

                ' Built with the same nine fields in the same order as in Insert. A column added
                ' in one method must be added in the other.
                Dim _FieldValues As List(Of CLS_FieldValues) = New List(Of CLS_FieldValues)

                With ContribucionesPedimentoInfo

                    _FieldValues.Add(New CLS_FieldValues("Clave", .Clave, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Caracteres))
                    _FieldValues.Add(New CLS_FieldValues("Patente", .Patente, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Caracteres))
                    _FieldValues.Add(New CLS_FieldValues("Pedimento", .Pedimento, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Caracteres))
                    _FieldValues.Add(New CLS_FieldValues("SeccionAduanera", .SeccionAduanera, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Caracteres))
                    _FieldValues.Add(New CLS_FieldValues("ClaveContribucion", .ClaveContribucion, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numericos))
                    _FieldValues.Add(New CLS_FieldValues("FormaPago", .FormaPago, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numericos))
                    _FieldValues.Add(New CLS_FieldValues("ImportePago", .ImportePago, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numericos))
                    _FieldValues.Add(New CLS_FieldValues("TipoPedimento", .TipoPedimento, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numericos))
                    _FieldValues.Add(New CLS_FieldValues("FechaPagoReal", .FechaPagoReal, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Texto))


                End With

                ' The record to change is picked by the entity's Id property, which
                ' GetEntityObject(Row) never fills in, so callers must set Id before updating.
                _result = Functions.UpdateinBook(BookName, _FieldValues, Nothing, ContribucionesPedimentoInfo.Id, ConnectionString)

            Catch ex As Exception
                Dim _msg As String = String.Format("CLS_ContribucionesPedimento_DAL.Update: {0}", ex.Message)
                Console.WriteLine(_msg)
                Throw New Exception(_msg)
            End Try
            Return _result
        End Function

#End Region

#Region " Delete "

        ''' <summary>
        '''  Elimina (lógicamente) el Registro
        ''' </summary>
        ''' <param name="Id"> Identificador del registro </param>
        Public Function Delete(ByVal Id As Int32) As Integer

            ' Multiplying by -1 turns a record with NUM_DOC 15 into -15, which hides it from every
            ' read here. The trailing SELECT @@RowCount makes the scalar result the number of rows
            ' the UPDATE changed. Unlike the other methods, Delete has no Try block, so database
            ' errors reach the caller unwrapped.
            Return SqlHelper.ExecuteScalar(String.Format("UPDATE {0} SET NUM_DOC = NUM_DOC * -1 WHERE NUM_DOC = {1}; SELECT @@RowCount ", HeaderTableName, Id), ConnectionString)

        End Function

#End Region

    End Class
End Namespace
