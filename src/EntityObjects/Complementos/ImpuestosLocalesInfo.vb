' Holds a local-taxes record. CLS_ImpuestosLocalesInfo keeps the header totals and two lists, one
' of CLS_RetencionesLocalesInfo rows and one of CLS_TrasladosLocalesInfo rows. Each row carries
' IdgMaestra and IdImpuestoLocal, which callers fill to tie it back to a header; these classes
' neither set nor check those links. Amounts, rates and totals are kept as strings, so nothing
' here parses, rounds or validates them. Each class nests a FieldNames class holding the string
' keys for its scalar properties.
Namespace EntityObjects.Complementos

    Public Class CLS_ImpuestosLocalesInfo

#Region "ATRIBUTOS"
        Private _Id As Integer
        Private _IdgMaestra As Integer
        ''' <summary>
        ''' Has no starting value, so it is Nothing until set. The payment-reception record, by
        ''' contrast, starts at "1.0".
        ''' </summary>
        Private _Version As String
        Private _TotaldeRetenciones As String
        Private _TotaldeTraslados As String
        ''' <summary>
        ''' Neither list is created here, so both stay Nothing until a caller assigns one. Code that
        ''' loops over them must assign them first or check for Nothing.
        ''' </summary>
        Private _RetencionesLocales As List(Of CLS_RetencionesLocalesInfo)
        Private _TrasladoLocales As List(Of CLS_TrasladosLocalesInfo)

#End Region

        ''' <summary>
        ''' There are keys only for the scalar properties and none for the two lists, so the lists
        ''' must be filled by other means than these keys.
        ''' </summary>
        Class FieldNames
            ''' <summary>
            ''' The key for Id is "Num_Doc", not the property name. The two row classes use the same
            ''' spelling.
            ''' </summary>
            Public Const Id As String = "Num_Doc"
            Public Const IdgMaestra As String = "IdgMaestra"
            Public Const Version As String = "Version"
            Public Const TotaldeRetenciones As String = "TotaldeRetenciones"
            Public Const TotaldeTraslados As String = "TotaldeTraslados"

        End Class

#Region "PROPIEDADES"

        Public Property Id As Integer
            Get
                Return _Id
            End Get
            Set(ByVal value As Integer)
                _Id = value
            End Set
        End Property

        Public Property IdgMaestra As Integer
            Get
                Return _IdgMaestra
            End Get
            Set(ByVal value As Integer)
                _IdgMaestra = value
            End Set
        End Property

        Public Property Version As String
            Get
                Return _Version
            End Get
            Set(ByVal value As String)
                _Version = value
            End Set
        End Property

        ''' <summary>
        ''' Totals are plain strings and are not computed from the rows in either list. If a caller
        ''' changes a row's Importe, it must update the matching total itself.
        ''' </summary>
        Public Property TotaldeRetenciones As String
            Get
                Return _TotaldeRetenciones
            End Get
            Set(ByVal value As String)
                _TotaldeRetenciones = value
            End Set
        End Property

        Public Property TotaldeTraslados As String
            Get
                Return _TotaldeTraslados
            End Get
            Set(ByVal value As String)
                _TotaldeTraslados = value
            End Set
        End Property

        Public Property RetencionesLocales As List(Of CLS_RetencionesLocalesInfo)
            Get
                Return _RetencionesLocales
            End Get
            Set(ByVal value As List(Of CLS_RetencionesLocalesInfo))
                ' The setter keeps the list passed in. Later changes the caller makes to that list
                ' show up through this property.
                _RetencionesLocales = value
            End Set
        End Property

        Public Property TrasladoLocales As List(Of CLS_TrasladosLocalesInfo)
            Get
                Return _TrasladoLocales
            End Get
            Set(ByVal value As List(Of CLS_TrasladosLocalesInfo))
                _TrasladoLocales = value
            End Set
        End Property

#End Region

    End Class

    ''' <summary>
    ''' One withheld local tax. IdgMaestra and IdImpuestoLocal are stored only as given, so it is up
    ''' to the caller to make them match the parent header.
    ''' </summary>
    Public Class CLS_RetencionesLocalesInfo

#Region "ATRIBUTOS"
        Private _Id As Integer
        Private _IdgMaestra As Integer
        Private _IdImpuestoLocal As Integer
        Private _ImpLocRetenido As String
        ''' <summary>
        ''' The rate is held as a string, exactly as assigned, so any format or decimal places the
        ''' caller uses are kept unchanged.
        ''' </summary>
        Private _TasadeRetencion As String
        ''' <summary>
        ''' TextAlias is a plain string with its own key in FieldNames; nothing in this class fills
        ''' or derives it.
        ''' </summary>
        Private _TextAlias As String
        Private _Importe As String
#End Region

#Region "PROPIEDADES"

        Public Property Id As Integer
            Get
                Return _Id
            End Get
            Set(ByVal value As Integer)
                _Id = value
            End Set
        End Property

        Public Property IdgMaestra As Integer
            Get
                Return _IdgMaestra
            End Get
            Set(ByVal value As Integer)
                _IdgMaestra = value
            End Set
        End Property

        Public Property IdImpuestoLocal As Integer
            Get
                Return _IdImpuestoLocal
            End Get
            Set(ByVal value As Integer)
                _IdImpuestoLocal = value
            End Set
        End Property

        Public Property ImpLocRetenido As String
            Get
                Return _ImpLocRetenido
            End Get
            Set(ByVal value As String)
                _ImpLocRetenido = value
            End Set
        End Property

        Public Property TasadeRetencion As String
            Get
                Return _TasadeRetencion
            End Get
            Set(ByVal value As String)
                _TasadeRetencion = value
            End Set
        End Property

        Public Property TextAlias As String
            Get
                Return _TextAlias
            End Get
            Set(ByVal value As String)
                _TextAlias = value
            End Set
        End Property

        Public Property Importe As String
            Get
                Return _Importe
            End Get
            Set(ByVal value As String)
                _Importe = value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' Same layout as the header's keys: "Num_Doc" for Id and the property names for the rest,
        ''' with no key for any list.
        ''' </summary>
        Class FieldNames
            Public Const Id As String = "Num_Doc"
            Public Const IdgMaestra As String = "IdgMaestra"
            Public Const IdImpuestoLocal As String = "IdImpuestoLocal"
            Public Const ImpLocRetenido As String = "ImpLocRetenido"
            Public Const TasadeRetencion As String = "TasadeRetencion"
            Public Const Importe As String = "Importe"
            Public Const TextAlias As String = "TextAlias"
        End Class

    End Class

    ''' <summary>
    ''' One transferred local tax, built like CLS_RetencionesLocalesInfo but with ImpLocTrasladado
    ''' and TasadeTraslado in place of the withheld-tax fields. Its integer fields start at 0 and
    ''' its strings at Nothing.
    ''' </summary>
    Public Class CLS_TrasladosLocalesInfo

#Region "ATRIBUTOS"
        Private _Id As Integer
        Private _IdgMaestra As Integer
        ''' <summary>
        ''' Every integer field here starts at 0. A row whose IdImpuestoLocal was never set
        ''' therefore reads as 0, not as missing.
        ''' </summary>
        Private _IdImpuestoLocal As Integer
        Private _ImpLocTrasladado As String
        Private _TasadeTraslado As String
        ''' <summary>
        ''' Kept as a string and never converted here, so the header's TotaldeTraslados is not
        ''' updated when it changes.
        ''' </summary>
        Private _Importe As String
        Private _TextAlias As String
#End Region

#Region "PROPIEDADES"
        Public Property Id As Integer
            Get
                Return _Id
            End Get
            Set(ByVal value As Integer)
                _Id = value
            End Set
        End Property

        Public Property IdgMaestra As Integer
            Get
                Return _IdgMaestra
            End Get
            Set(ByVal value As Integer)
                _IdgMaestra = value
            End Set
        End Property

        Public Property IdImpuestoLocal As Integer
            Get
                Return _IdImpuestoLocal
            End Get
            Set(ByVal value As Integer)
                _IdImpuestoLocal = value
            End Set
        End Property

        Public Property ImpLocTrasladado As String
            Get
                Return _ImpLocTrasladado
            End Get
            Set(ByVal value As String)
                _ImpLocTrasladado = value
            End Set
        End Property

        Public Property TasadeTraslado As String
            Get
                Return _TasadeTraslado
            End Get
            Set(ByVal value As String)
                _TasadeTraslado = value
            End Set
        End Property

        Public Property Importe As String
            Get
                Return _Importe
            End Get
            Set(ByVal value As String)
                _Importe = value
            End Set
        End Property

        Public Property TextAlias As String
            Get
                Return _TextAlias
            End Get
            Set(ByVal value As String)
                _TextAlias = value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' "Num_Doc" for Id and the property names for the other fields; the keys cover every
        ''' property of this class.
        ''' </summary>
        Class FieldNames
            Public Const Id As String = "Num_Doc"
            Public Const IdgMaestra As String = "IdgMaestra"
            Public Const IdImpuestoLocal As String = "IdImpuestoLocal"
            Public Const ImpLocTrasladado As String = "ImpLocTrasladado"
            Public Const TasadeTraslado As String = "TasadeTraslado"
            Public Const Importe As String = "Importe"
            Public Const TextAlias As String = "TextAlias"
        End Class

    End Class

End Namespace
