' Holds payment totals as Decimal values: three retention totals, base and tax pairs for the
' IVA16, IVA8 and IVA0 groups, a base for IVAExento, and MontoTotalPagos, all linked to an
' operation by OperacionId. The class only stores these numbers. Nothing here sums payments or
' derives a tax from its base, so every total is whatever a caller assigns. FieldNames and Fields
' name the column for each member, with Id mapped to NUM_DOC.
Namespace EntityObjects
Public Class CLS_PagosTotales

    ''' <summary>
    ''' Id and OperacionId are the only Integer members and default to 0, so a new totals object
    ''' reads 0 for both.
    ''' </summary>
    Private _ID As Integer = 0
    ''' <summary>
    ''' Unlike the String amounts in CLS_Pago and CLS_Retencion.Importe, these totals are Decimal,
    ''' so they can be added directly. Decimal keeps base-ten values exact: 0.10D plus 0.20D gives
    ''' 0.30D, with no binary rounding error. Every total starts at 0D, so a real total of zero and
    ''' one never assigned read the same.
    ''' </summary>
    Private _TotalRetencionesIVA As Decimal = 0D
    Private _TotalRetencionesISR As Decimal = 0D
    Private _TotalRetencionesIEPS As Decimal = 0D
    ''' <summary>
    ''' Base and tax amounts are separate fields with no link. Setting TotalTrasladosBaseIVA16 to
    ''' 1000D leaves TotalTrasladosImpuestoIVA16 at 0D until a caller assigns it as well.
    ''' </summary>
    Private _TotalTrasladosBaseIVA16 As Decimal = 0D
    Private _TotalTrasladosImpuestoIVA16 As Decimal = 0D
    Private _TotalTrasladosBaseIVA8 As Decimal = 0D
    Private _TotalTrasladosImpuestoIVA8 As Decimal = 0D
    Private _TotalTrasladosBaseIVA0 As Decimal = 0D
    Private _TotalTrasladosImpuestoIVA0 As Decimal = 0D
    ''' <summary>
    ''' IVAExento has a base field but no tax field, unlike the IVA16, IVA8 and IVA0 groups, each of
    ''' which has both.
    ''' </summary>
    Private _TotalTrasladosBaseIVAExento As Decimal = 0D
    ''' <summary>
    ''' MontoTotalPagos is stored apart from the other totals, and nothing here checks it against
    ''' their sum. A caller totalling three payments of 100D, 250D and 50D must store 400D itself.
    ''' </summary>
    Private _MontoTotalPagos As Decimal = 0D
    Private _OperacionId As Integer = 0

#Region " Methods Properties (User * ) "

    Public Property Id() As Integer
        Get
            Return (Me._ID)
        End Get
        Set(ByVal Value As Integer)
            Me._ID = Value
        End Set
    End Property

    ''' <summary>
    ''' The setters accept any Decimal, including negative values; no range check is made here.
    ''' </summary>
    Public Property TotalRetencionesIVA() As Decimal
        Get
            Return (Me._TotalRetencionesIVA)
        End Get
        Set(ByVal Value As Decimal)
            Me._TotalRetencionesIVA = Value
        End Set
    End Property

    Public Property TotalRetencionesISR() As Decimal
        Get
            Return (Me._TotalRetencionesISR)
        End Get
        Set(ByVal Value As Decimal)
            Me._TotalRetencionesISR = Value
        End Set
    End Property

    Public Property TotalRetencionesIEPS() As Decimal
        Get
            Return (Me._TotalRetencionesIEPS)
        End Get
        Set(ByVal Value As Decimal)
            Me._TotalRetencionesIEPS = Value
        End Set
    End Property

    Public Property TotalTrasladosBaseIVA16() As Decimal
        Get
            Return (Me._TotalTrasladosBaseIVA16)
        End Get
        Set(ByVal Value As Decimal)
            Me._TotalTrasladosBaseIVA16 = Value
        End Set
    End Property

    ''' <summary>
    ''' This getter returns the stored Decimal as the caller computed it, not the base times a rate.
    ''' </summary>
    Public Property TotalTrasladosImpuestoIVA16() As Decimal
        Get
            Return (Me._TotalTrasladosImpuestoIVA16)
        End Get
        Set(ByVal Value As Decimal)
            Me._TotalTrasladosImpuestoIVA16 = Value
        End Set
    End Property

    Public Property TotalTrasladosBaseIVA8() As Decimal
        Get
            Return (Me._TotalTrasladosBaseIVA8)
        End Get
        Set(ByVal Value As Decimal)
            Me._TotalTrasladosBaseIVA8 = Value
        End Set
    End Property

    Public Property TotalTrasladosImpuestoIVA8() As Decimal
        Get
            Return (Me._TotalTrasladosImpuestoIVA8)
        End Get
        Set(ByVal Value As Decimal)
            Me._TotalTrasladosImpuestoIVA8 = Value
        End Set
    End Property

    Public Property TotalTrasladosBaseIVA0() As Decimal
        Get
            Return (Me._TotalTrasladosBaseIVA0)
        End Get
        Set(ByVal Value As Decimal)
            Me._TotalTrasladosBaseIVA0 = Value
        End Set
    End Property

    Public Property TotalTrasladosImpuestoIVA0() As Decimal
        Get
            Return (Me._TotalTrasladosImpuestoIVA0)
        End Get
        Set(ByVal Value As Decimal)
            Me._TotalTrasladosImpuestoIVA0 = Value
        End Set
    End Property

    Public Property TotalTrasladosBaseIVAExento() As Decimal
        Get
            Return (Me._TotalTrasladosBaseIVAExento)
        End Get
        Set(ByVal Value As Decimal)
            Me._TotalTrasladosBaseIVAExento = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored Decimal as is. With the default of 0D, a consumer cannot tell whether the
    ''' totals have been filled yet.
    ''' </summary>
    Public Property MontoTotalPagos() As Decimal
        Get
            Return (Me._MontoTotalPagos)
        End Get
        Set(ByVal Value As Decimal)
            Me._MontoTotalPagos = Value
        End Set
    End Property

    Public Property OperacionId() As Integer
        Get
            Return (Me._OperacionId)
        End Get
        Set(ByVal Value As Integer)
            Me._OperacionId = Value
        End Set
    End Property

#End Region
#Region " Classes Fields, FieldNames, and Validators (User * ) "
    ''' <summary>
    ''' Overridable names let a subclass map a total to another column. The constants in Fields are
    ''' fixed, so the two classes should be changed together.
    ''' </summary>
    Public Class FieldNames
        Public Overridable ReadOnly Property ID() As String
            Get
                Return "NUM_DOC"
            End Get
        End Property

        Public Overridable ReadOnly Property TotalRetencionesIVA() As String
            Get
                Return "TotalRetencionesIVA"
            End Get
        End Property

        Public Overridable ReadOnly Property TotalRetencionesISR() As String
            Get
                Return "TotalRetencionesISR"
            End Get
        End Property

        Public Overridable ReadOnly Property TotalRetencionesIEPS() As String
            Get
                Return "TotalRetencionesIEPS"
            End Get
        End Property

        Public Overridable ReadOnly Property TotalTrasladosBaseIVA16() As String
            Get
                Return "TotalTrasladosBaseIVA16"
            End Get
        End Property

        Public Overridable ReadOnly Property TotalTrasladosImpuestoIVA16() As String
            Get
                Return "TotalTrasladosImpuestoIVA16"
            End Get
        End Property

        Public Overridable ReadOnly Property TotalTrasladosBaseIVA8() As String
            Get
                Return "TotalTrasladosBaseIVA8"
            End Get
        End Property

        Public Overridable ReadOnly Property TotalTrasladosImpuestoIVA8() As String
            Get
                Return "TotalTrasladosImpuestoIVA8"
            End Get
        End Property

        Public Overridable ReadOnly Property TotalTrasladosBaseIVA0() As String
            Get
                Return "TotalTrasladosBaseIVA0"
            End Get
        End Property

        Public Overridable ReadOnly Property TotalTrasladosImpuestoIVA0() As String
            Get
                Return "TotalTrasladosImpuestoIVA0"
            End Get
        End Property

        Public Overridable ReadOnly Property TotalTrasladosBaseIVAExento() As String
            Get
                Return "TotalTrasladosBaseIVAExento"
            End Get
        End Property

        Public Overridable ReadOnly Property MontoTotalPagos() As String
            Get
                Return "MontoTotalPagos"
            End Get
        End Property

        Public Overridable ReadOnly Property OperacionId() As String
            Get
                Return "OperacionId"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Every member has a constant here that matches the FieldNames property of the same name, so
    ''' both classes must be extended together when a total is added.
    ''' </summary>
    Public Class Fields
        Public Const ID As String = "NUM_DOC"
        Public Const TotalRetencionesIVA As String = "TotalRetencionesIVA"
        Public Const TotalRetencionesISR As String = "TotalRetencionesISR"
        Public Const TotalRetencionesIEPS As String = "TotalRetencionesIEPS"
        Public Const TotalTrasladosBaseIVA16 As String = "TotalTrasladosBaseIVA16"
        Public Const TotalTrasladosImpuestoIVA16 As String = "TotalTrasladosImpuestoIVA16"
        Public Const TotalTrasladosBaseIVA8 As String = "TotalTrasladosBaseIVA8"
        Public Const TotalTrasladosImpuestoIVA8 As String = "TotalTrasladosImpuestoIVA8"
        Public Const TotalTrasladosBaseIVA0 As String = "TotalTrasladosBaseIVA0"
        Public Const TotalTrasladosImpuestoIVA0 As String = "TotalTrasladosImpuestoIVA0"
        Public Const TotalTrasladosBaseIVAExento As String = "TotalTrasladosBaseIVAExento"
        Public Const MontoTotalPagos As String = "MontoTotalPagos"
        Public Const OperacionId As String = "OperacionId"
    End Class

#End Region
End Class
End Namespace
