' Holds one record of twelve values as a plain mutable object. Each private field is read and
' written only through the public property of the same name, with no checks or conversion. The
' nested FieldNames class pairs each property with a fixed name string. The constructor sets
' nothing, so a new instance starts with strings as Nothing, numbers at 0 and FechaSeleccion at
' Date.MinValue until each property is assigned.
Namespace EntityObjects.DIOT

    Public Class CLS_SeleccionAutomatizada_Info
        Private _Id As Integer
        Private _Clave As String
        Private _Patente As String
        Private _Pedimento As String
        Private _SeccionAduanera As String
        ''' <summary>
        ''' ConsecutivoRemesa, NumeroSeleccion, SemaforoFiscal and TipoOperacion are Double, so
        ''' codes are held as floating values and a leading zero is lost once stored, for example 01
        ''' becomes 1.
        ''' </summary>
        Private _ConsecutivoRemesa As Double
        Private _NumeroSeleccion As Double
        ''' <summary>
        ''' The date and the time are kept apart, the time as text in HoraSeleccion, and nothing
        ''' here combines them; an unassigned date reads as Date.MinValue.
        ''' </summary>
        Private _FechaSeleccion As Date
        Private _HoraSeleccion As String
        Private _SemaforoFiscal As Double
        Private _ClaveDocumento As String
        Private _TipoOperacion As Double

        ''' <summary>
        ''' Empty constructor, so every field keeps its type default and callers must set each
        ''' property they rely on.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Name strings for each property. Id is paired with Num_Doc rather than Id, so any lookup
        ''' by name must use these constants and not the property names.
        ''' </summary>
        Public Class FieldNames
            Public Const Id As String = "Num_Doc"
            Public Const Clave As String = "Clave"
            Public Const Patente As String = "Patente"
            Public Const Pedimento As String = "Pedimento"
            Public Const SeccionAduanera As String = "SeccionAduanera"
            Public Const ConsecutivoRemesa As String = "ConsecutivoRemesa"
            Public Const NumeroSeleccion As String = "NumeroSeleccion"
            Public Const FechaSeleccion As String = "FechaSeleccion"
            Public Const HoraSeleccion As String = "HoraSeleccion"
            Public Const SemaforoFiscal As String = "SemaforoFiscal"
            Public Const ClaveDocumento As String = "ClaveDocumento"
            Public Const TipoOperacion As String = "TipoOperacion"
        End Class
        ''' <summary>
        ''' The getter returns by assigning to the property name, which is VB's implicit return. The
        ''' setter stores the value unchanged, with no range or null check; every property below
        ''' follows this pattern.
        ''' </summary>
        Public Property Id() As Integer
            Get
                Id = _Id
            End Get
            Set(ByVal value As Integer)
                _Id = value
            End Set
        End Property
        Public Property Clave() As String
            Get
                Clave = _Clave
            End Get
            Set(ByVal value As String)
                _Clave = value
            End Set
        End Property
        Public Property Patente() As String
            Get
                Patente = _Patente
            End Get
            Set(ByVal value As String)
                _Patente = value
            End Set
        End Property
        Public Property Pedimento() As String
            Get
                Pedimento = _Pedimento
            End Get
            Set(ByVal value As String)
                _Pedimento = value
            End Set
        End Property
        Public Property SeccionAduanera() As String
            Get
                SeccionAduanera = _SeccionAduanera
            End Get
            Set(ByVal value As String)
                _SeccionAduanera = value
            End Set
        End Property
        Public Property ConsecutivoRemesa() As Double
            Get
                ConsecutivoRemesa = _ConsecutivoRemesa
            End Get
            Set(ByVal value As Double)
                _ConsecutivoRemesa = value
            End Set
        End Property
        Public Property NumeroSeleccion() As Double
            Get
                NumeroSeleccion = _NumeroSeleccion
            End Get
            Set(ByVal value As Double)
                _NumeroSeleccion = value
            End Set
        End Property
        Public Property FechaSeleccion() As Date
            Get
                FechaSeleccion = _FechaSeleccion
            End Get
            Set(ByVal value As Date)
                _FechaSeleccion = value
            End Set
        End Property
        Public Property HoraSeleccion() As String
            Get
                HoraSeleccion = _HoraSeleccion
            End Get
            Set(ByVal value As String)
                _HoraSeleccion = value
            End Set
        End Property
        Public Property SemaforoFiscal() As Double
            Get
                SemaforoFiscal = _SemaforoFiscal
            End Get
            Set(ByVal value As Double)
                _SemaforoFiscal = value
            End Set
        End Property
        Public Property ClaveDocumento() As String
            Get
                ClaveDocumento = _ClaveDocumento
            End Get
            Set(ByVal value As String)
                _ClaveDocumento = value
            End Set
        End Property
        Public Property TipoOperacion() As Double
            Get
                TipoOperacion = _TipoOperacion
            End Get
            Set(ByVal value As Double)
                _TipoOperacion = value
            End Set
        End Property
    End Class
End Namespace
