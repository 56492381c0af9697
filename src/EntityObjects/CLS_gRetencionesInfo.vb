' Holds one tax line for a comprobante: Id, IdComprobante, tax key and name, amount, base, factor
' type, and rate or fee. Values pass straight through properties with no calculation, so importe
' is whatever the caller set and is not recomputed from Base and TasaOCuota. Column names are
' provided twice, as constants in DataBaseFieldName and as overridable instance properties in
' FieldNames. The two sets return the same strings.
Namespace EntityObjects
Public Class CLS_gRetencionesInfo
    Private m_Id As Integer
    Private m_IdComprobante As Integer
    Private m_Clave_Impuesto As String
    Private m_impuesto As String
    Private m_importe As Decimal
    Private m_Base As Decimal
    ''' <summary>
    ''' TipoFactor is a Decimal here, while CLS_gTrasladosInfo and CLS_ImpuestoProducto_Info keep
    ''' TipoFactor as a String. Code copying between these classes needs a conversion.
    ''' </summary>
    Private m_TipoFactor As Decimal
    Private m_TasaOCuota As Decimal

    ''' <summary>
    ''' Constants need no instance and VB inlines them, so a change means recompiling any assembly
    ''' that uses them. As elsewhere, Id maps to the NUM_DOC column.
    ''' </summary>
    Public Class DataBaseFieldName

        '''<summary>    Este campo representa la columna  Id  </summary>
        Public Const Id As String = "NUM_DOC"
        Public Const IdComprobante As String = "IdComprobante"
        Public Const Clave_Impuesto As String = "Clave_Impuesto"
        ''' <summary>
        ''' VB identifiers ignore case, so the lowercase impuesto and importe names are ordinary
        ''' members. The column strings themselves keep the lowercase spelling.
        ''' </summary>
        Public Const impuesto As String = "impuesto"
        Public Const importe As String = "importe"
        Public Const Base As String = "Base"
        Public Const TipoFactor As String = "TipoFactor"
        Public Const TasaOCuota As String = "TasaOCuota"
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

    Public Property TipoFactor() As Decimal
        Get
            Return Me.m_TipoFactor
        End Get
        Set(ByVal value As Decimal)
            Me.m_TipoFactor = value
        End Set
    End Property

    ''' <summary>
    ''' As a Decimal, the rate multiplies exactly: Base 1000 with TasaOCuota 0.10 gives 100 if a
    ''' caller does the product, which this class never does.
    ''' </summary>
    Public Property TasaOCuota() As Decimal
        Get
            Return Me.m_TasaOCuota
        End Get
        Set(ByVal value As Decimal)
            Me.m_TasaOCuota = value
        End Set
    End Property

    ''' <summary>
    ''' These are the same column names, exposed as Overridable properties. If a derived class
    ''' overrides one, such as Base, DataBaseFieldName.Base still says Base, and the two lookups
    ''' then disagree.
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

        Public Overridable ReadOnly Property TipoFactor() As String
            Get
                Return "TipoFactor"
            End Get
        End Property

        Public Overridable ReadOnly Property TasaOCuota() As String
            Get
                Return "TasaOCuota"
            End Get
        End Property
    End Class
End Class
End Namespace
