' Carries one tax entry keyed by Id and linked through IdDetalle and ClaveGuidDet. It holds the
' entry's type, tax, factor type, rate or fee, base and amount. Each property wraps the private
' field declared right after it, and the nested FieldName class gives the column name for each
' property as a constant. The class stores values as given and computes nothing, so Importe is not
' derived from Base and TasaOCuota.
Namespace EntityObjects
    Public Class CLS_ImpuestoProducto_Info

        ''' <remarks>Descripcion del campo: Identificador Unico del registro como llave primaria</remarks>
        Public Property [Id]() As Integer
            Get
                ' The square brackets around these property names are VB escaped identifiers. None
                ' of the names is a reserved word, so [Id] and Id refer to the same member.
                Return Me.m_Id
            End Get
            Set(ByVal value As Integer)
                Me.m_Id = value
            End Set
        End Property
        Private m_Id As Integer

        Public Property [IdDetalle]() As Integer
            Get
                Return Me.m_IdDetalle
            End Get
            Set(ByVal value As Integer)
                Me.m_IdDetalle = value
            End Set
        End Property
        Private m_IdDetalle As Integer

        Public Property [Tipo]() As String
            Get
                Return Me.m_Tipo
            End Get
            Set(ByVal value As String)
                Me.m_Tipo = value
            End Set
        End Property
        Private m_Tipo As String

        Public Property [Impuesto]() As String
            Get
                Return Me.m_Impuesto
            End Get
            Set(ByVal value As String)
                Me.m_Impuesto = value
            End Set
        End Property
        Private m_Impuesto As String

        Public Property [TipoFactor]() As String
            Get
                Return Me.m_TipoFactor
            End Get
            Set(ByVal value As String)
                Me.m_TipoFactor = value
            End Set
        End Property
        Private m_TipoFactor As String

        ''' <summary>
        ''' Decimal keeps rates exact. A caller computing Base * TasaOCuota as 1000 * 0.16 gets
        ''' exactly 160, although this class never does that multiplication.
        ''' </summary>
        Public Property [TasaOCuota]() As Decimal
            Get
                Return Me.m_TasaOCuota
            End Get
            Set(ByVal value As Decimal)
                Me.m_TasaOCuota = value
            End Set
        End Property
        Private m_TasaOCuota As Decimal

        Public Property [Base]() As Decimal
            Get
                Return Me.m_Base
            End Get
            Set(ByVal value As Decimal)
                Me.m_Base = value
            End Set
        End Property
        Private m_Base As Decimal

        Public Property [Importe]() As Decimal
            Get
                Return Me.m_Importe
            End Get
            Set(ByVal value As Decimal)
                Me.m_Importe = value
            End Set
        End Property
        Private m_Importe

        ''' <summary>
        ''' ClaveGuidDet is a String, so no GUID format is checked when it is assigned.
        ''' </summary>
        Public Property [ClaveGuidDet]() As String
            Get
                Return Me.m_ClaveGuidDet
            End Get
            Set(ByVal value As String)
                Me.m_ClaveGuidDet = value
            End Set
        End Property
        Private m_ClaveGuidDet As String


        ''' <summary>
        ''' Representa los nombre de los campos que tiene el objeto en la Base de Datos.
        ''' </summary>
        Public Class FieldName

            ''' <remarks>Descripcion del campo: Identificador Unico del registro como llave primaria</remarks>
            Public Const Id As String = "Num_Doc"

            ''' <summary>
            ''' From here on each column name equals its property name; only Id, above, is renamed,
            ''' to Num_Doc.
            ''' </summary>
            Public Const IdDetalle As String = "IdDetalle"

            Public Const Tipo As String = "Tipo"

            Public Const Impuesto As String = "Impuesto"

            Public Const TipoFactor As String = "TipoFactor"

            Public Const TasaOCuota As String = "TasaOCuota"

            Public Const Base As String = "Base"

            Public Const Importe As String = "Importe"

            Public Const ClaveGuidDet As String = "ClaveGuidDet"

        End Class
    End Class
End Namespace
