' Carries eleven values for one record: Id and Clave, then PatenteAduana, NumeroPedimento and
' SeccionAduanera, then RFCTransportista, CURPTransportista and NombreTransportista, and finally
' ClavePaísTransporte, IdentificadorTransporte and FechaPagoReal. Every value except Id and
' FechaPagoReal is a string, so unlike the sibling classes no code here is stored as a Double and
' loses leading zeros. Properties pass values straight through, and FieldNames holds one name
' string per property.
Namespace EntityObjects.DIOT
    Public Class CLS_TransporteMercancias_Info
        Private _Id As Integer
        Private _Clave As String
        ''' <summary>
        ''' PatenteAduana and NumeroPedimento take the places held by Patente and Pedimento in the
        ''' other classes of this namespace, and their name strings differ as well. Code matching
        ''' records across these classes by name must translate them.
        ''' </summary>
        Private _PatenteAduana As String
        Private _NumeroPedimento As String
        Private _SeccionAduanera As String
        ''' <summary>
        ''' RFC and CURP are both kept as text with no format or length check, and either may be
        ''' Nothing when unset.
        ''' </summary>
        Private _RFCTransportista As String
        Private _CURPTransportista As String
        Private _NombreTransportista As String
        ''' <summary>
        ''' The identifier contains an accented í, and the FieldNames constant repeats it exactly,
        ''' so any name match against it must keep that character rather than a plain i.
        ''' </summary>
        Private _ClavePaísTransporte As String
        Private _IdentificadorTransporte As String
        Private _FechaPagoReal As Date

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Id pairs with Num_Doc, and the other ten constants equal their property names, the
        ''' accented one included.
        ''' </summary>
        Public Class FieldNames
            Public Const Id As String = "Num_Doc"
            Public Const Clave As String = "Clave"
            Public Const PatenteAduana As String = "PatenteAduana"
            Public Const NumeroPedimento As String = "NumeroPedimento"
            Public Const SeccionAduanera As String = "SeccionAduanera"
            Public Const RFCTransportista As String = "RFCTransportista"
            Public Const CURPTransportista As String = "CURPTransportista"
            Public Const NombreTransportista As String = "NombreTransportista"
            Public Const ClavePaísTransporte As String = "ClavePaísTransporte"
            Public Const IdentificadorTransporte As String = "IdentificadorTransporte"
            Public Const FechaPagoReal As String = "FechaPagoReal"
        End Class
        ''' <summary>
        ''' Pass-through property with the implicit-return getter; no member in this class validates
        ''' its value.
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
        Public Property PatenteAduana() As String
            Get
                PatenteAduana = _PatenteAduana
            End Get
            Set(ByVal value As String)
                _PatenteAduana = value
            End Set
        End Property
        Public Property NumeroPedimento() As String
            Get
                NumeroPedimento = _NumeroPedimento
            End Get
            Set(ByVal value As String)
                _NumeroPedimento = value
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
        Public Property RFCTransportista() As String
            Get
                RFCTransportista = _RFCTransportista
            End Get
            Set(ByVal value As String)
                _RFCTransportista = value
            End Set
        End Property
        Public Property CURPTransportista() As String
            Get
                CURPTransportista = _CURPTransportista
            End Get
            Set(ByVal value As String)
                _CURPTransportista = value
            End Set
        End Property
        Public Property NombreTransportista() As String
            Get
                NombreTransportista = _NombreTransportista
            End Get
            Set(ByVal value As String)
                _NombreTransportista = value
            End Set
        End Property
        Public Property ClavePaísTransporte() As String
            Get
                ClavePaísTransporte = _ClavePaísTransporte
            End Get
            Set(ByVal value As String)
                _ClavePaísTransporte = value
            End Set
        End Property
        Public Property IdentificadorTransporte() As String
            Get
                IdentificadorTransporte = _IdentificadorTransporte
            End Get
            Set(ByVal value As String)
                _IdentificadorTransporte = value
            End Set
        End Property
        Public Property FechaPagoReal() As Date
            Get
                FechaPagoReal = _FechaPagoReal
            End Get
            Set(ByVal value As Date)
                _FechaPagoReal = value
            End Set
        End Property
    End Class
End Namespace
