Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

Namespace BusinessLayer
    ''' <summary>
    ''' The groupings of the CFDI (gAgrupaciones); each origin and type has a "Sin clasificar" one.
    ''' </summary>
    Public Class CLS_AgrupacionesBAL
        Public Const m_BookName As String = "gAgrupaciones"
        Public Const m_Version As String = "1.0.0.0"
        Public Const m_SinClasificar As String = "Sin clasificar"

        Private m_Data As New CoreFoundation.Common.DataLayer.CLS_BaseDataObject

        Public Property ConnectionString() As String
            Get
                Return m_Data.ConnectionString
            End Get
            Set(ByVal value As String)
                m_Data.ConnectionString = value
            End Set
        End Property

        ''' <summary>
        ''' The "Sin clasificar" grouping of an origin and type, or Nothing.
        ''' </summary>
        Public Function GetAgrupacionSinClasificar(Origen As String, TipoComprobante As String) As CLS_AgrupacionesInfo
            Return GetSinClasificar(" AND Origen = @Origen AND TipoComprobante = @TipoComprobante", Origen, TipoComprobante).FirstOrDefault
        End Function

        ''' <summary>
        ''' Every "Sin clasificar" grouping.
        ''' </summary>
        Public Function GetAgreupacionesDefault() As List(Of CLS_AgrupacionesInfo)
            Return GetSinClasificar("", Nothing, Nothing)
        End Function

        ''' <summary>
        ''' Adds the "Sin clasificar" groupings that are missing.
        ''' </summary>
        Public Sub FillDefaulDataBase()
            For Each Origen In {"Clientes", "Proveedores"}
                For Each Tipo In {"ingreso", "egreso", "traslado", "nomina", "pago"}
                    If GetAgrupacionSinClasificar(Origen, Tipo) Is Nothing Then
                        Functions.InsertinBook(m_BookName, New List(Of CLS_FieldValues) From {
                            New CLS_FieldValues("Nombre", m_SinClasificar),
                            New CLS_FieldValues("Descripcion", $"{m_SinClasificar} {Origen} {Tipo}"),
                            New CLS_FieldValues("Origen", Origen),
                            New CLS_FieldValues("TipoComprobante", Tipo)}, Nothing, ConnectionString)
                    End If
                Next
            Next
        End Sub

        Public Function GetBookStructure(AssemblyName As String) As CLS_BookStructure
            Return NewBookStructure(AssemblyName, m_BookName, "Agrupaciones de comprobantes", m_Version,
                AddFields(New CLS_Template_Field_Collection, "Nombre:TEXTO:255", "Descripcion:TEXTO:255", "Origen:TEXTO:100", "TipoComprobante:TEXTO:100"))
        End Function

        Private Function GetSinClasificar(Where As String, Origen As String, TipoComprobante As String) As List(Of CLS_AgrupacionesInfo)
            Dim TableName As String = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(m_BookName)
            If String.IsNullOrEmpty(TableName) Then Return New List(Of CLS_AgrupacionesInfo)
            Dim Data As DataTable = m_Data.ExecuteDatatable(String.Format("SELECT NUM_DOC, Nombre, Origen, TipoComprobante FROM {0} WHERE NUM_DOC > 0 AND Nombre = @Nombre{1} ORDER BY NUM_DOC", TableName, Where),
                                                            {"@Nombre", "@Origen", "@TipoComprobante"}, {m_SinClasificar, Origen, TipoComprobante})
            Return Data.Rows.Cast(Of DataRow).Select(Function(Row) New CLS_AgrupacionesInfo With {.Id = Row("NUM_DOC"), .Nombre = Row("Nombre").ToString,
                                                                                                 .Origen = Row("Origen").ToString, .TipoComprobante = Row("TipoComprobante").ToString}).ToList
        End Function

    End Class
End Namespace
