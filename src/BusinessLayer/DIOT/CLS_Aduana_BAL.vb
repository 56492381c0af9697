Imports System.Reflection
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.DIOT
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.DIOT

Namespace BusinessLayer.DIOT
    ''' <summary>
    ''' A customs book (gAduana_*) over its Info class: the template fields are the Info's FieldNames
    ''' constants in order (Id aside), which are also the columns of its .asc layout file.
    ''' </summary>
    Public MustInherit Class CLS_Aduana_BAL(Of TInfo As New)
        Public Const m_Version As String = "1.0.0.0"
        Public ReadOnly BookName As String
        Public ReadOnly Description As String

        Protected Sub New(BookName As String, Description As String)
            Me.BookName = BookName : Me.Description = Description
        End Sub

        ''' <summary>(property, column) pairs of the Info class, without Id; the property is Nothing where the Info has none.</summary>
        Private Function Columns() As IEnumerable(Of KeyValuePair(Of PropertyInfo, String))
            Return GetType(TInfo).GetNestedType("FieldNames").GetFields().Where(Function(f) f.IsLiteral AndAlso f.Name <> "Id").
                Select(Function(f) New KeyValuePair(Of PropertyInfo, String)(GetType(TInfo).GetProperty(f.Name), CStr(f.GetRawConstantValue())))
        End Function

        Public Overridable Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
            Return AddFields(New CLS_Template_Field_Collection, Columns.Select(Function(c) String.Format("{0}:{1}:{2}", c.Value,
                If(c.Key Is Nothing OrElse c.Key.PropertyType Is GetType(String), "TEXTO", If(c.Key.PropertyType Is GetType(Date), "FECHA", "NUMERO")), 100)).ToArray)
        End Function

        ''' <summary>Fills the Info from a row of the layout table; empty values keep their defaults.</summary>
        Public Overridable Function GetEntityObject(Row As DataRow) As TInfo
            Dim Info As New TInfo
            For Each c In Columns().Where(Function(x) x.Key IsNot Nothing)
                If Row.Table.Columns.Contains(c.Value) AndAlso Not IsDBNull(Row(c.Value)) AndAlso CStr(Row(c.Value)).Trim <> "" Then
                    c.Key.SetValue(Info, CompilerServices.Conversions.ChangeType(Row(c.Value), c.Key.PropertyType))
                End If
            Next
            Return Info
        End Function

        ''' <summary>Inserts the record (Id 0) or updates it; returns its NUM_DOC or the rows changed.</summary>
        Public Overridable Function Save(Info As TInfo) As Integer
            Dim Values As List(Of CLS_FieldValues) = Columns.Where(Function(c) c.Key IsNot Nothing).Select(Function(c) New CLS_FieldValues(c.Value, c.Key.GetValue(Info))).ToList
            Dim Id As Integer = CInt(GetType(TInfo).GetProperty("Id").GetValue(Info))
            If Id > 0 Then Return Functions.UpdateinBook(BookName, Values, Nothing, Id)
            Return Functions.InsertinBook(BookName, Values)
        End Function

        ''' <summary>The header table bears the book's name, so report scripts can name it.</summary>
        Public Function GetBookStructure(AssemblyName As String) As CLS_BookStructure
            Dim Result As CLS_BookStructure = NewBookStructure(AssemblyName, BookName, Description, m_Version, GetTemplateFieldCollection())
            Result.BookInfo.HeaderTableName = BookName
            Return Result
        End Function
    End Class

    Public Class CLS_DatosGenerales_BAL : Inherits CLS_Aduana_BAL(Of CLS_DatosGenerales_Info)
        Private ReadOnly DAL As New CLS_DatosGenerales_DAL
        Public Sub New()
            MyBase.New(CLS_DatosGenerales_DAL.BookName, "Datos generales del pedimento (501)")
        End Sub
        Public Overrides Function GetEntityObject(Row As DataRow) As CLS_DatosGenerales_Info
            Return DAL.GetEntityObject(Row)
        End Function
        Public Overrides Function Save(Info As CLS_DatosGenerales_Info) As Integer
            Return If(Info.Id > 0, DAL.Update(Info), DAL.Insert(Info))
        End Function
    End Class

    Public Class CLS_Facturas_BAL : Inherits CLS_Aduana_BAL(Of CLS_Facturas_Info)
        Private ReadOnly DAL As New CLS_Facturas_DAL
        Public Sub New()
            MyBase.New(CLS_Facturas_DAL.BookName, "Facturas del pedimento (505)")
        End Sub
        Public Overrides Function GetEntityObject(Row As DataRow) As CLS_Facturas_Info
            Return DAL.GetEntityObject(Row)
        End Function
        Public Overrides Function Save(Info As CLS_Facturas_Info) As Integer
            Return If(Info.Id > 0, DAL.Update(Info), DAL.Insert(Info))
        End Function
    End Class

    Public Class CLS_CuentasAduanerasGarantia_BAL : Inherits CLS_Aduana_BAL(Of CLS_CuentasAduanerasGarantia_Info)
        Private ReadOnly DAL As New CLS_CuentasAduanerasGarantia_DAL
        Public Sub New()
            MyBase.New(CLS_CuentasAduanerasGarantia_DAL.BookName, "Cuentas aduaneras de garantía por partida (555)")
        End Sub
        Public Overrides Function GetEntityObject(Row As DataRow) As CLS_CuentasAduanerasGarantia_Info
            Return DAL.GetEntityObject(Row)
        End Function
        Public Overrides Function Save(Info As CLS_CuentasAduanerasGarantia_Info) As Integer
            Return If(Info.Id > 0, DAL.Update(Info), DAL.Insert(Info))
        End Function
    End Class

    Public Class CLS_TasasPedimento_BAL : Inherits CLS_Aduana_BAL(Of CLS_TasasPedimento_Info)
        Private ReadOnly DAL As New CLS_TasasPedimento_DAL
        Public Sub New()
            MyBase.New(CLS_TasasPedimento_DAL.BookName, "Tasas del pedimento (509)")
        End Sub
        Public Overrides Function GetEntityObject(Row As DataRow) As CLS_TasasPedimento_Info
            Return DAL.GetEntityObject(Row)
        End Function
        Public Overrides Function Save(Info As CLS_TasasPedimento_Info) As Integer
            Return If(Info.Id > 0, DAL.Update(Info), DAL.Insert(Info))
        End Function
    End Class

    Public Class CLS_ContribucionesPedimento_BAL : Inherits CLS_Aduana_BAL(Of CLS_ContribucionesPedimento_Info)
        Private ReadOnly DAL As New CLS_ContribucionesPedimento_DAL
        Public Sub New()
            MyBase.New(CLS_ContribucionesPedimento_DAL.BookName, "Contribuciones del pedimento (510)")
        End Sub
        Public Overrides Function GetEntityObject(Row As DataRow) As CLS_ContribucionesPedimento_Info
            Return DAL.GetEntityObject(Row)
        End Function
        Public Overrides Function Save(Info As CLS_ContribucionesPedimento_Info) As Integer
            Return If(Info.Id > 0, DAL.Update(Info), DAL.Insert(Info))
        End Function
    End Class

    Public Class CLS_Partidas_BAL : Inherits CLS_Aduana_BAL(Of CLS_Partidas_Info)
        Private ReadOnly DAL As New CLS_Partidas_DAL
        Public Sub New()
            MyBase.New(CLS_Partidas_DAL.BookName, "Partidas del pedimento (551)")
        End Sub
        Public Overrides Function GetEntityObject(Row As DataRow) As CLS_Partidas_Info
            Return DAL.GetEntityObject(Row)
        End Function
        Public Overrides Function Save(Info As CLS_Partidas_Info) As Integer
            Return If(Info.Id > 0, DAL.Update(Info), DAL.Insert(Info))
        End Function
    End Class

    Public Class CLS_DiferenciasContribucionesPedimento_BAL : Inherits CLS_Aduana_BAL(Of CLS_DiferenciasContribucionesPedimento_Info)
        Private ReadOnly DAL As New CLS_DiferenciasContribucionesPedimento_DAL
        Public Sub New()
            MyBase.New(CLS_DiferenciasContribucionesPedimento_DAL.BookName, "Diferencias de contribuciones (702)")
        End Sub
        Public Overrides Function GetEntityObject(Row As DataRow) As CLS_DiferenciasContribucionesPedimento_Info
            Return DAL.GetEntityObject(Row)
        End Function
        Public Overrides Function Save(Info As CLS_DiferenciasContribucionesPedimento_Info) As Integer
            Return If(Info.Id > 0, DAL.Update(Info), DAL.Insert(Info))
        End Function
    End Class

    Public Class CLS_CuentasTerceros_BAL : Inherits CLS_Aduana_BAL(Of CLS_CuentasTerceros_Info)
        Private ReadOnly DAL As New CLS_CuentasTerceros_DAL
        Public Sub New()
            MyBase.New(CLS_CuentasTerceros_DAL.BookName, "Cuentas de terceros DIOT")
        End Sub
        Public Overrides Function GetEntityObject(Row As DataRow) As CLS_CuentasTerceros_Info
            Return DAL.GetEntityObject(Row)
        End Function
        Public Overrides Function Save(Info As CLS_CuentasTerceros_Info) As Integer
            Return If(Info.Id > 0, DAL.Update(Info), DAL.Insert(Info))
        End Function
    End Class

    Public Class CLS_TransporteMercancias_BAL : Inherits CLS_Aduana_BAL(Of CLS_TransporteMercancias_Info)
        Public Sub New()
            MyBase.New("gAduana_TransporteMercancias", "Transporte de mercancías (502)")
        End Sub
    End Class

    Public Class CLS_Guias_BAL : Inherits CLS_Aduana_BAL(Of CLS_Guias_Info)
        Public Sub New()
            MyBase.New("gAduana_Guias", "Guías (503)")
        End Sub
    End Class

    Public Class CLS_Contenedores_BAL : Inherits CLS_Aduana_BAL(Of CLS_Contenedores_Info)
        Public Sub New()
            MyBase.New("gAduana_Contenedores", "Contenedores (504)")
        End Sub
    End Class

    Public Class CLS_FechaPedimento_BAL : Inherits CLS_Aduana_BAL(Of CLS_FechaPedimento_Info)
        Public Sub New()
            MyBase.New("gAduana_FechaPedimento", "Fechas del pedimento (506)")
        End Sub
    End Class

    Public Class CLS_CasosPedimento_BAL : Inherits CLS_Aduana_BAL(Of CLS_CasosPedimento_Info)
        Public Sub New()
            MyBase.New("gAduana_CasosPedimento", "Casos del pedimento (507)")
        End Sub
    End Class

    Public Class CLS_CuentasAduanerasGarantiaPedimento_BAL : Inherits CLS_Aduana_BAL(Of CLS_CuentasAduanerasGarantiaPedimento_Info)
        Public Sub New()
            MyBase.New("gAduana_CuentasAduanerasGarantiaPedimento", "Cuentas aduaneras de garantía del pedimento (508)")
        End Sub
    End Class

    Public Class CLS_ObservacionesPedimento_BAL : Inherits CLS_Aduana_BAL(Of CLS_ObservacionesPedimento_Info)
        Public Sub New()
            MyBase.New("gAduana_ObservacionesPedimento", "Observaciones del pedimento (511)")
        End Sub
    End Class

    Public Class CLS_DescargoMercancias_BAL : Inherits CLS_Aduana_BAL(Of CLS_DescargoMercancias_Info)
        Public Sub New()
            MyBase.New("gAduana_DescargoMercancias", "Descargo de mercancías (512)")
        End Sub
    End Class

    Public Class CLS_DestinatariosMercancia_BAL : Inherits CLS_Aduana_BAL(Of CLS_DestinatariosMercancia_Info)
        Public Sub New()
            MyBase.New("gAduana_DestinatariosMercancia", "Destinatarios de la mercancía (520)")
        End Sub
    End Class

    Public Class CLS_Mercancias_BAL : Inherits CLS_Aduana_BAL(Of CLS_Mercancias_Info)
        Public Sub New()
            MyBase.New("gAduana_Mercancias", "Mercancías (552)")
        End Sub
    End Class

    Public Class CLS_Permisos_BAL : Inherits CLS_Aduana_BAL(Of CLS_Permisos_Info)
        Public Sub New()
            MyBase.New("gAduana_Permisos", "Permisos (553)")
        End Sub
    End Class

    Public Class CLS_IdentificadoresNivelPartida_BAL : Inherits CLS_Aduana_BAL(Of CLS_IdentificadoresNivelPartida_Info)
        Public Sub New()
            MyBase.New("gAduana_IdentificadoresNivelPartida", "Identificadores por partida (554)")
        End Sub
    End Class

    Public Class CLS_TasasNivelPartida_BAL : Inherits CLS_Aduana_BAL(Of CLS_TasasNivelPartida_Info)
        Public Sub New()
            MyBase.New("gAduana_TasasNivelPartida", "Tasas por partida (556)")
        End Sub
    End Class

    Public Class CLS_ContribucionesNivelPartida_BAL : Inherits CLS_Aduana_BAL(Of CLS_ContribucionesNivelPartida_Info)
        Public Sub New()
            MyBase.New("gAduana_ContribucionesNivelPartida", "Contribuciones por partida (557)")
        End Sub
    End Class

    Public Class CLS_ObservacionesNivelPartida_BAL : Inherits CLS_Aduana_BAL(Of CLS_ObservacionesNivelPartida_Info)
        Public Sub New()
            MyBase.New("gAduana_ObservacionesNivelPartida", "Observaciones por partida (558)")
        End Sub
    End Class

    Public Class CLS_Rectificaciones_BAL : Inherits CLS_Aduana_BAL(Of CLS_Rectificaciones_Info)
        Public Sub New()
            MyBase.New("gAduana_Rectificaciones", "Rectificaciones (701)")
        End Sub
    End Class

    Public Class CLS_SeleccionAutomatizada_BAL : Inherits CLS_Aduana_BAL(Of CLS_SeleccionAutomatizada_Info)
        Public Sub New()
            MyBase.New("gAduana_SeleccionAutomatizada", "Selección automatizada")
        End Sub
    End Class

    Public Class CLS_IncidenciasReconocimientoAduanero_BAL : Inherits CLS_Aduana_BAL(Of CLS_IncidenciasReconocimientoAduanero_Info)
        Public Sub New()
            MyBase.New("gAduana_IncidenciasReconocimientoAduanero", "Incidencias del reconocimiento aduanero")
        End Sub
    End Class

    Public Class CLS_Resumen_BAL : Inherits CLS_Aduana_BAL(Of CLS_Resumen_Info)
        Public Sub New()
            MyBase.New("gAduana_Resumen", "Resumen")
        End Sub
    End Class
End Namespace
