' Holds one tax line for a comprobante, with Id, IdComprobante, tax key and name, factor type,
' rate, amount and base, and maps each value to a column name. Properties are plain wrappers, so
' tasa, Base and importe are stored independently and never recomputed from one another. Column
' names appear both as constants in DataBaseFieldName and as overridable instance properties in
' FieldNames. Both give TipoFactor as Tipo Factor, with a space.
Namespace EntityObjects
Public Class CLS_gTrasladosInfo
    Private m_Id As Integer
    Private m_IdComprobante As Integer
    Private m_Clave_Impuesto As String
    Private m_impuesto As String
    ''' <summary>
    ''' TipoFactor is text here, unlike the Decimal TipoFactor on CLS_gRetencionesInfo, so values
    ''' copied between the two need conversion.
    ''' </summary>
    Private m_TipoFactor As String
    Private m_tasa As Decimal
    Private m_importe As Decimal
    Private m_Base As Decimal
    ''' <summary>
    ''' As in the sibling classes, Id is stored in the NUM_DOC column.
    ''' </summary>
    Public Class DataBaseFieldName

        '''<summary>    Este campo representa la columna  Id  </summary>
        Public Const Id As String = "NUM_DOC"
        Public Const IdComprobante As String = "IdComprobante"
        Public Const Clave_Impuesto As String = "Clave_Impuesto"
        Public Const impuesto As String = "impuesto"
        ''' <summary>
        ''' This column name contains a space, so any SQL built from it has to quote the identifier,
        ''' for example in brackets. Every other name here matches its property, apart from Id.
        ''' </summary>
        Public Const TipoFactor As String = "Tipo Factor"
        ''' <summary>
        ''' The rate column here is named tasa, whereas the retention and product tax classes use
        ''' TasaOCuota.
        ''' </summary>
        Public Const tasa As String = "tasa"
        Public Const importe As String = "importe"
        Public Const Base As String = "Base"
    End Class

    Public Property Id() As Integer
        Get
            Return Me.m_Id
        End Get
        Set(ByVal value As Integer)
            Me.m_Id = value
        End Set
    End Property
    Public Property IdComprobante() As Integer
        Get
            Return Me.m_IdComprobante
        End Get
        Set(ByVal value As Integer)
            Me.m_IdComprobante = value
        End Set
    End Property


    Public Property Clave_Impuesto() As String
        Get
            Return Me.m_Clave_Impuesto
        End Get
        Set(ByVal value As String)
            Me.m_Clave_Impuesto = value
        End Set
    End Property


    Public Property impuesto() As String
        Get
            Return Me.m_impuesto
        End Get
        Set(ByVal value As String)
            Me.m_impuesto = value
        End Set
    End Property

    Public Property TipoFactor() As String
        Get
            Return Me.m_TipoFactor
        End Get
        Set(ByVal value As String)
            Me.m_TipoFactor = value
        End Set
    End Property

    Public Property tasa() As Decimal
        Get
            Return Me.m_tasa
        End Get
        Set(ByVal value As Decimal)
            Me.m_tasa = value
        End Set
    End Property

    Public Property importe() As Decimal
        Get
            Return Me.m_importe
        End Get
        Set(ByVal value As Decimal)
            Me.m_importe = value
        End Set
    End Property
    Public Property Base() As Decimal
        Get
            Return Me.m_Base
        End Get
        Set(ByVal value As Decimal)
            Me.m_Base = value
        End Set
    End Property

    ''' <summary>
    ''' These must return the same strings as DataBaseFieldName, including the space in Tipo Factor,
    ''' or code that mixes the two will address different columns.
    ''' </summary>
    Public Class FieldNames

        '''<summary>    Este campo representa la columna  Id  </summary>
        Public Overridable ReadOnly Property Id() As String
            Get
                Return "NUM_DOC"
            End Get
        End Property
        Public Overridable ReadOnly Property IdComprobante() As String
            Get
                Return "IdComprobante"
            End Get
        End Property
        Public Overridable ReadOnly Property Clave_Impuesto() As String
            Get
                Return "Clave_Impuesto"
            End Get
        End Property
        Public Overridable ReadOnly Property impuesto() As String
            Get
                Return "impuesto"
            End Get
        End Property
        Public Overridable ReadOnly Property TipoFactor() As String
            Get
                ' An override that drops the space would no longer match
                ' DataBaseFieldName.TipoFactor or any SQL written against the Tipo Factor column.
                Return "Tipo Factor"
            End Get
        End Property

        Public Overridable ReadOnly Property tasa() As String
            Get
                Return "tasa"
            End Get
        End Property
        Public Overridable ReadOnly Property importe() As String
            Get
                Return "importe"
            End Get
        End Property
        Public Overridable ReadOnly Property Base() As String
            Get
                Return "Base"
            End Get
        End Property

    End Class
End Class
End Namespace
