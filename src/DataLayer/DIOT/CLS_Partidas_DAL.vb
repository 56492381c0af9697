' Moves customs line-item records between the database book gAduana_Partidas and CLS_Partidas_Info
' entities. The constructor takes the system connection string from global configuration and asks
' CLS_MAESTRA for the physical table name. Reads and Delete use that table name in SQL built as
' text and run through SqlHelper, while Insert and Update pass the logical BookName to the
' Functions helpers. Reads turn DataRows into entities through the DataRow overload of
' GetEntityObject, and writes build a list of CLS_FieldValues with a column, value and type. A row
' counts as deleted once its NUM_DOC is zero or below, which is why Delete negates NUM_DOC and
' both reads filter on NUM_DOC > 0.
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.DIOT

Namespace DataLayer.DIOT

    Public Class CLS_Partidas_DAL

        ''' <summary>
        ''' Logical name of the book. It goes to CLS_MAESTRA to look up the table name, and to
        ''' InsertinBook and UpdateinBook, which take the book name rather than the table.
        ''' </summary>
        Public Const BookName As String = "gAduana_Partidas"

        ''' <summary>
        ''' Starts out equal to BookName and is replaced in the constructor only when configuration
        ''' is available. It is pasted straight into every SELECT and UPDATE, so it must name a
        ''' table that has a NUM_DOC column.
        ''' </summary>
        Public HeaderTableName As String = BookName

        ''' <summary>
        ''' Backing field for ConnectionString; it stays Nothing when the constructor finds no
        ''' configuration.
        ''' </summary>
        Private m_ConnectionString As String
        Public Property ConnectionString() As String
            Get
                Return m_ConnectionString
            End Get
            Set(value As String)
                m_ConnectionString = value
            End Set
        End Property

        Sub New()
            ' Both the connection string and the table lookup depend on this guard. When CONFIG is
            ' Nothing or its connection string is empty, nothing is set, and the caller must
            ' assign ConnectionString before calling any method.
            If [GLOBAL].CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                Me.ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
                ' The table name is resolved once per instance, here, so later calls keep using
                ' the name found at construction.
                Dim DAL As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
                HeaderTableName = DAL.GetHeaderTableName(BookName)
            End If
        End Sub

#Region "ENTITY OBJECT"

        ''' <summary>
        ''' Obtiene un objeto de entidad con los datos del Partidas
        ''' </summary>
        Public Function GetEntityObject() As DataTable
            Try
                ' Returns every active row. NUM_DOC > 0 hides rows that Delete has negated.
                Dim DT As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE NUM_DOC > 0", HeaderTableName), ConnectionString)
                ' An empty result comes back as Nothing rather than as an empty table, so callers
                ' must test for Nothing before reading Rows.
                If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then
                    Return DT
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                ' Each wrapped method writes the error to the console and then throws a new
                ' exception whose message starts with the method name; only the message text of
                ' the original exception is carried over.
                Console.WriteLine(String.Format("CLS_Partidas_DAL.GetEntityObject: {0}", ex.Message))
                Throw New Exception(String.Format("CLS_Partidas_DAL.GetEntityObject: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Obtiene un objeto de entidad con los datos de Partidas
        ''' </summary>
        Public Function GetEntityObject(Row As DataRow) As CLS_Partidas_Info
            Try
                ' A missing row raises an exception here, which the Catch below wraps as
                ' "CLS_Partidas_DAL.GetEntityObject: No recibí…".
                If Row Is Nothing Then
                    Throw New Exception("No recibí los datos para llenar el objeto entidad.")
                End If

                ' Properties whose column is DBNull are not assigned, so they keep whatever value
                ' a new CLS_Partidas_Info starts with.
                Dim Entity As New CLS_Partidas_Info
                If Row IsNot Nothing Then
                    With Entity
                        ' Each Row("name") lookup throws if the table has no column by that name,
                        ' so the source query must return all of these columns. Values are
                        ' assigned as Object and converted to the property types at run time, and
                        ' a failed conversion is wrapped by the Catch.
                        If Not IsDBNull(Row("Clave")) Then .Clave = Row("Clave")
                        If Not IsDBNull(Row("Patente")) Then .Patente = Row("Patente")
                        If Not IsDBNull(Row("Pedimento")) Then .Pedimento = Row("Pedimento")
                        If Not IsDBNull(Row("SeccionAduanera")) Then .SeccionAduanera = Row("SeccionAduanera")
                        If Not IsDBNull(Row("Fraccion")) Then .Fraccion = Row("Fraccion")
                        If Not IsDBNull(Row("SecuenciaFraccion")) Then .SecuenciaFraccion = Row("SecuenciaFraccion")
                        If Not IsDBNull(Row("SubdivisionFraccion")) Then .SubdivisionFraccion = Row("SubdivisionFraccion")
                        If Not IsDBNull(Row("DescripcionMercancia")) Then .DescripcionMercancia = Row("DescripcionMercancia")
                        If Not IsDBNull(Row("PrecioUnitario")) Then .PrecioUnitario = Row("PrecioUnitario")
                        If Not IsDBNull(Row("ValorAduana")) Then .ValorAduana = Row("ValorAduana")
                        If Not IsDBNull(Row("ValorComercial")) Then .ValorComercial = Row("ValorComercial")
                        If Not IsDBNull(Row("ValorDolares")) Then .ValorDolares = Row("ValorDolares")
                        If Not IsDBNull(Row("CantidadUMComercial")) Then .CantidadUMComercial = Row("CantidadUMComercial")
                        If Not IsDBNull(Row("UnidadMedidaComercial")) Then .UnidadMedidaComercial = Row("UnidadMedidaComercial")
                        If Not IsDBNull(Row("CantidadUMTarifa")) Then .CantidadUMTarifa = Row("CantidadUMTarifa")
                        If Not IsDBNull(Row("UnidadMedidaTarifa")) Then .UnidadMedidaTarifa = Row("UnidadMedidaTarifa")
                        If Not IsDBNull(Row("ValorAgregado")) Then .ValorAgregado = Row("ValorAgregado")
                        If Not IsDBNull(Row("ClaveVinculacion")) Then .ClaveVinculacion = Row("ClaveVinculacion")
                        If Not IsDBNull(Row("MetodoValorizacion")) Then .MetodoValorizacion = Row("MetodoValorizacion")
                        If Not IsDBNull(Row("CodigoMercanciaProducto")) Then .CodigoMercanciaProducto = Row("CodigoMercanciaProducto")
                        If Not IsDBNull(Row("MarcaMercanciaProducto")) Then .MarcaMercanciaProducto = Row("MarcaMercanciaProducto")
                        If Not IsDBNull(Row("ModeloMercanciaProducto")) Then .ModeloMercanciaProducto = Row("ModeloMercanciaProducto")
                        If Not IsDBNull(Row("PaisOrigenDestino")) Then .PaisOrigenDestino = Row("PaisOrigenDestino")
                        If Not IsDBNull(Row("PaisCompradorVendedor")) Then .PaisCompradorVendedor = Row("PaisCompradorVendedor")
                        If Not IsDBNull(Row("EntidadFedOrigen")) Then .EntidadFedOrigen = Row("EntidadFedOrigen")
                        If Not IsDBNull(Row("EntidadFedDestino")) Then .EntidadFedDestino = Row("EntidadFedDestino")
                        If Not IsDBNull(Row("EntidadFedComprador")) Then .EntidadFedComprador = Row("EntidadFedComprador")
                        If Not IsDBNull(Row("EntidadFedVendedor")) Then .EntidadFedVendedor = Row("EntidadFedVendedor")
                        If Not IsDBNull(Row("TipoOperacion")) Then .TipoOperacion = Row("TipoOperacion")
                        If Not IsDBNull(Row("ClaveDocumento")) Then .ClaveDocumento = Row("ClaveDocumento")
                        ' The row's NUM_DOC is not read into the entity here; the entity gets only
                        ' the columns listed above.
                        If Not IsDBNull(Row("FechaPagoReal")) Then .FechaPagoReal = Row("FechaPagoReal")
                    End With
                End If

                Return Entity
            Catch ex As Exception
                Console.WriteLine(String.Format("CLS_Partidas_DAL.GetEntityObject: {0}", ex.Message))
                Throw New Exception(String.Format("CLS_Partidas_DAL.GetEntityObject: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Obtiene un objeto de entidad con los datos de Partidas
        ''' </summary>
        Public Function GetEntityObject(Id As Integer) As CLS_Partidas_Info
            Try
                ' Id is an Integer, so the formatted SQL holds only a number. The extra NUM_DOC >
                ' 0 term makes deleted rows unreachable: after Delete(15) the row holds NUM_DOC =
                ' -15, and GetEntityObject(15) finds nothing.
                Dim DT As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE NUM_DOC = {1} AND NUM_DOC > 0",
                                                                           HeaderTableName, Id), ConnectionString)
                ' When no active row matches, the method returns this empty entity rather than
                ' Nothing, unlike the parameterless overload, which returns Nothing for an empty
                ' table.
                Dim PartidasInfo As New CLS_Partidas_Info
                If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then
                    ' Only the first matching row is mapped; any further rows with the same
                    ' NUM_DOC are ignored.
                    PartidasInfo = GetEntityObject(DT.Rows(0))
                End If

                Return PartidasInfo
            Catch ex As Exception
                Console.WriteLine(String.Format("CLS_Partidas_DAL.GetEntityObject: {0}", ex.Message))
                Throw New Exception(String.Format("CLS_Partidas_DAL.GetEntityObject: {0}", ex.Message))
            End Try
        End Function

#End Region

#Region "CRUD Methods"

        ''' <summary>
        ''' Inserta en la base de datos a un objeto de entidad con los datos de Partidas
        ''' </summary>
        Public Function Insert(PartidasInfo As CLS_Partidas_Info) As Integer
            Try
                If PartidasInfo IsNot Nothing Then
                    ' Each entry pairs a column name with the entity value and the FieldType that
                    ' the book helper uses to write it. The same 31 columns appear in
                    ' GetEntityObject(Row) and Update, so a new column has to be added in all
                    ' three places.
                    Dim Head As List(Of CLS_FieldValues) = New List(Of CLS_FieldValues)

                    With PartidasInfo
                        ' The first four columns go as Varchar, the rest as text, Numeric or
                        ' DateTime. Changing a type here alters how the helper writes the value,
                        ' and Update keeps a matching copy of this list.
                        Head.Add(New CLS_FieldValues("Clave", .Clave, FieldType.Varchar))
                        Head.Add(New CLS_FieldValues("Patente", .Patente, FieldType.Varchar))
                        Head.Add(New CLS_FieldValues("Pedimento", .Pedimento, FieldType.Varchar))
                        Head.Add(New CLS_FieldValues("SeccionAduanera", .SeccionAduanera, FieldType.Varchar))
                        Head.Add(New CLS_FieldValues("Fraccion", .Fraccion, FieldType.text))
                        Head.Add(New CLS_FieldValues("SecuenciaFraccion", .SecuenciaFraccion, FieldType.Numeric))
                        Head.Add(New CLS_FieldValues("SubdivisionFraccion", .SubdivisionFraccion, FieldType.text))
                        Head.Add(New CLS_FieldValues("DescripcionMercancia", .DescripcionMercancia, FieldType.text))
                        Head.Add(New CLS_FieldValues("PrecioUnitario", .PrecioUnitario, FieldType.Numeric))
                        Head.Add(New CLS_FieldValues("ValorAduana", .ValorAduana, FieldType.Numeric))
                        Head.Add(New CLS_FieldValues("ValorComercial", .ValorComercial, FieldType.Numeric))
                        Head.Add(New CLS_FieldValues("ValorDolares", .ValorDolares, FieldType.Numeric))
                        Head.Add(New CLS_FieldValues("CantidadUMComercial", .CantidadUMComercial, FieldType.Numeric))
                        Head.Add(New CLS_FieldValues("UnidadMedidaComercial", .UnidadMedidaComercial, FieldType.text))
                        Head.Add(New CLS_FieldValues("CantidadUMTarifa", .CantidadUMTarifa, FieldType.Numeric))
                        Head.Add(New CLS_FieldValues("UnidadMedidaTarifa", .UnidadMedidaTarifa, FieldType.text))
                        Head.Add(New CLS_FieldValues("ValorAgregado", .ValorAgregado, FieldType.Numeric))
                        Head.Add(New CLS_FieldValues("ClaveVinculacion", .ClaveVinculacion, FieldType.text))
                        Head.Add(New CLS_FieldValues("MetodoValorizacion", .MetodoValorizacion, FieldType.text))
                        Head.Add(New CLS_FieldValues("CodigoMercanciaProducto", .CodigoMercanciaProducto, FieldType.text))
                        Head.Add(New CLS_FieldValues("MarcaMercanciaProducto", .MarcaMercanciaProducto, FieldType.text))
                        Head.Add(New CLS_FieldValues("ModeloMercanciaProducto", .ModeloMercanciaProducto, FieldType.text))
                        Head.Add(New CLS_FieldValues("PaisOrigenDestino", .PaisOrigenDestino, FieldType.text))
                        Head.Add(New CLS_FieldValues("PaisCompradorVendedor", .PaisCompradorVendedor, FieldType.text))
                        Head.Add(New CLS_FieldValues("EntidadFedOrigen", .EntidadFedOrigen, FieldType.text))
                        Head.Add(New CLS_FieldValues("EntidadFedDestino", .EntidadFedDestino, FieldType.text))
                        Head.Add(New CLS_FieldValues("EntidadFedComprador", .EntidadFedComprador, FieldType.text))
                        Head.Add(New CLS_FieldValues("EntidadFedVendedor", .EntidadFedVendedor, FieldType.text))
                        Head.Add(New CLS_FieldValues("TipoOperacion", .TipoOperacion, FieldType.text))
                        Head.Add(New CLS_FieldValues("ClaveDocumento", .ClaveDocumento, FieldType.text))
                        Head.Add(New CLS_FieldValues("FechaPagoReal", .FechaPagoReal, FieldType.DateTime))
                    End With

                    ' Inserts through the book helper under the logical BookName, with Nothing for
                    ' the third argument. The Integer the helper returns is passed straight back
                    ' to the caller.
                    Return Functions.InsertinBook(BookName, Head, Nothing, ConnectionString)
                Else
                    ' A Nothing entity ends up as the exception "CLS_Partidas_DAL.Insert: No
                    ' recibí el parámetro correcto." after the Catch wraps it.
                    Throw New Exception("No recibí el parámetro correcto.")
                End If
            Catch ex As Exception
                Console.WriteLine(String.Format("CLS_Partidas_DAL.Insert: {0}", ex.Message))
                Throw New Exception(String.Format("CLS_Partidas_DAL.Insert: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Actualiza en la base de datos un objeto de entidad con los datos de Partidas
        ''' </summary>
        Public Function Update(PartidasInfo As CLS_Partidas_Info) As Integer
            Try
                If PartidasInfo IsNot Nothing Then
                    ' The field list is identical to the one in Insert, so the two must be kept in
                    ' step column by column.
                    Dim Head As List(Of CLS_FieldValues) = New List(Of CLS_FieldValues)

                    With PartidasInfo
                        Head.Add(New CLS_FieldValues("Clave", .Clave, FieldType.Varchar))
                        Head.Add(New CLS_FieldValues("Patente", .Patente, FieldType.Varchar))
                        Head.Add(New CLS_FieldValues("Pedimento", .Pedimento, FieldType.Varchar))
                        Head.Add(New CLS_FieldValues("SeccionAduanera", .SeccionAduanera, FieldType.Varchar))
                        Head.Add(New CLS_FieldValues("Fraccion", .Fraccion, FieldType.text))
                        Head.Add(New CLS_FieldValues("SecuenciaFraccion", .SecuenciaFraccion, FieldType.Numeric))
                        Head.Add(New CLS_FieldValues("SubdivisionFraccion", .SubdivisionFraccion, FieldType.text))
                        Head.Add(New CLS_FieldValues("DescripcionMercancia", .DescripcionMercancia, FieldType.text))
                        Head.Add(New CLS_FieldValues("PrecioUnitario", .PrecioUnitario, FieldType.Numeric))
                        Head.Add(New CLS_FieldValues("ValorAduana", .ValorAduana, FieldType.Numeric))
                        Head.Add(New CLS_FieldValues("ValorComercial", .ValorComercial, FieldType.Numeric))
                        Head.Add(New CLS_FieldValues("ValorDolares", .ValorDolares, FieldType.Numeric))
                        Head.Add(New CLS_FieldValues("CantidadUMComercial", .CantidadUMComercial, FieldType.Numeric))
                        Head.Add(New CLS_FieldValues("UnidadMedidaComercial", .UnidadMedidaComercial, FieldType.text))
                        Head.Add(New CLS_FieldValues("CantidadUMTarifa", .CantidadUMTarifa, FieldType.Numeric))
                        Head.Add(New CLS_FieldValues("UnidadMedidaTarifa", .UnidadMedidaTarifa, FieldType.text))
                        Head.Add(New CLS_FieldValues("ValorAgregado", .ValorAgregado, FieldType.Numeric))
                        Head.Add(New CLS_FieldValues("ClaveVinculacion", .ClaveVinculacion, FieldType.text))
                        Head.Add(New CLS_FieldValues("MetodoValorizacion", .MetodoValorizacion, FieldType.text))
                        Head.Add(New CLS_FieldValues("CodigoMercanciaProducto", .CodigoMercanciaProducto, FieldType.text))
                        Head.Add(New CLS_FieldValues("MarcaMercanciaProducto", .MarcaMercanciaProducto, FieldType.text))
                        Head.Add(New CLS_FieldValues("ModeloMercanciaProducto", .ModeloMercanciaProducto, FieldType.text))
                        Head.Add(New CLS_FieldValues("PaisOrigenDestino", .PaisOrigenDestino, FieldType.text))
                        Head.Add(New CLS_FieldValues("PaisCompradorVendedor", .PaisCompradorVendedor, FieldType.text))
                        Head.Add(New CLS_FieldValues("EntidadFedOrigen", .EntidadFedOrigen, FieldType.text))
                        Head.Add(New CLS_FieldValues("EntidadFedDestino", .EntidadFedDestino, FieldType.text))
                        Head.Add(New CLS_FieldValues("EntidadFedComprador", .EntidadFedComprador, FieldType.text))
                        Head.Add(New CLS_FieldValues("EntidadFedVendedor", .EntidadFedVendedor, FieldType.text))
                        Head.Add(New CLS_FieldValues("TipoOperacion", .TipoOperacion, FieldType.text))
                        Head.Add(New CLS_FieldValues("ClaveDocumento", .ClaveDocumento, FieldType.text))
                        Head.Add(New CLS_FieldValues("FechaPagoReal", .FechaPagoReal, FieldType.DateTime))
                    End With

                    ' The record to change is picked by PartidasInfo.Id, so the entity passed in
                    ' must carry the Id of an existing record. The helper's Integer result is
                    ' returned unchanged.
                    Return Functions.UpdateinBook(BookName, Head, Nothing, PartidasInfo.Id, ConnectionString)
                Else
                    ' A Nothing entity ends up as the exception "CLS_Partidas_DAL.Update: No
                    ' recibí el parámetro correcto." after the Catch wraps it.
                    Throw New Exception("No recibí el parámetro correcto.")
                End If
            Catch ex As Exception
                Console.WriteLine(String.Format("CLS_Partidas_DAL.Update: {0}", ex.Message))
                Throw New Exception(String.Format("CLS_Partidas_DAL.Update: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Elimina un objeto de entidad con los datos de Partidas
        ''' </summary>
        Public Function Delete(Id As Integer) As Integer
            ' Delete does a soft delete by negating NUM_DOC, and the reads above then skip the
            ' row. Example: Delete(15) turns 15 into -15, and @@RowCount returns 1. A second
            ' Delete(15) matches nothing and returns 0, while Delete(-15) would match the row and
            ' turn it back to 15. There is no Try block here, so database errors reach the caller
            ' unwrapped, and the scalar Object is converted to Integer on return.
            Return SqlHelper.ExecuteScalar(String.Format("UPDATE {0} SET NUM_DOC = NUM_DOC * -1 WHERE NUM_DOC = {1}; SELECT @@RowCount ", HeaderTableName, Id), ConnectionString)
        End Function


#End Region

    End Class

End Namespace
