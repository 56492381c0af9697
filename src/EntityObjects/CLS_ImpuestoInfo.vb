' Carries one tax line: an Id, a tax string, and a Decimal rate and amount, with plain properties
' and no column-name mapping. Nothing derives Importe from Tasa, so a caller that sets Tasa to
' 0.16 must also set Importe itself.
Namespace EntityObjects
Public Class CLS_ImpuestoInfo
    Private m_ID As Integer
    Private _impuesto As String
    Private m_tasa As Decimal
    Private m_importe As Decimal

    Public Property Id() As Integer
        Get
            Return Me.m_ID
        End Get
        Set(ByVal value As Integer)
            Me.m_ID = value
        End Set
    End Property

    Public Property Impuesto() As String
        Get
            Return Me._impuesto
        End Get
        Set(ByVal value As String)
            Me._impuesto = value
        End Set
    End Property

    Public Property Tasa() As Decimal
        Get
            Return Me.m_tasa
        End Get
        Set(ByVal value As Decimal)
            Me.m_tasa = value
        End Set
    End Property

    Public Property Importe() As Decimal
        Get
            Return Me.m_importe
        End Get
        Set(ByVal value As Decimal)
            Me.m_importe = value
        End Set
    End Property
End Class
End Namespace
