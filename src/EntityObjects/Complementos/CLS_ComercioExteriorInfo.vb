Namespace EntityObjects.Complementos

    ''' <summary>
    ''' Foreign-trade complement header (book gComercioExterior). CertificadoOrigen and Subdivision
    ''' stay Nothing when their column is null; the parties start as empty objects.
    ''' </summary>
    Public Class CLS_ComercioExteriorInfo

        ''' <summary>
        ''' Column names are Overridable ReadOnly instance properties, so a subclass can point a
        ''' member at another column. Each value here equals its member name.
        ''' </summary>
        Public Class FieldNames
            Public Overridable ReadOnly Property Version As String = "Version"
            Public Overridable ReadOnly Property MotivoTraslado As String = "MotivoTraslado"
            Public Overridable ReadOnly Property TipoOperacion As String = "TipoOperacion"
            Public Overridable ReadOnly Property ClaveDePedimento As String = "ClaveDePedimento"
            Public Overridable ReadOnly Property CertificadoOrigen As String = "CertificadoOrigen"
            Public Overridable ReadOnly Property NumCertificadoOrigen As String = "NumCertificadoOrigen"
            Public Overridable ReadOnly Property NumeroExportadorConfiable As String = "NumeroExportadorConfiable"
            Public Overridable ReadOnly Property Incoterm As String = "Incoterm"
            Public Overridable ReadOnly Property Subdivision As String = "Subdivision"
            Public Overridable ReadOnly Property Observaciones As String = "Observaciones"
            Public Overridable ReadOnly Property TipoCambioUSD As String = "TipoCambioUSD"
            Public Overridable ReadOnly Property TotalUSD As String = "TotalUSD"
            ''' <summary>
            ''' The three Operacion ids are the only members that tie the header to an operation. No
            ''' CLS_OperacionInfo reference is held.
            ''' </summary>
            Public Overridable ReadOnly Property OperacionId As String = "OperacionId"
            Public Overridable ReadOnly Property OperacionBookId As String = "OperacionBookId"
            Public Overridable ReadOnly Property OperacionGenericId As String = "OperacionGenericId"
        End Class

        ''' <summary>
        ''' Id has no entry in FieldNames, unlike the other scalar members, so its column is not
        ''' named here.
        ''' </summary>
        Public Property Id As Integer
        Public Property Version As String = String.Empty
        Public Property MotivoTraslado As String = String.Empty
        Public Property TipoOperacion As String = String.Empty
        Public Property ClaveDePedimento As String = String.Empty
        ''' <summary>
        ''' CertificadoOrigen and Subdivision are Integer?, so Nothing marks an absent value,
        ''' distinct from 0. Use HasValue to tell the two apart.
        ''' </summary>
        Public Property CertificadoOrigen As Integer?
        Public Property NumCertificadoOrigen As String = String.Empty
        Public Property NumeroExportadorConfiable As String = String.Empty
        Public Property Incoterm As String = String.Empty
        Public Property Subdivision As Integer?
        Public Property Observaciones As String = String.Empty
        ''' <summary>
        ''' TipoCambioUSD and TotalUSD start at 0. Nothing here computes TotalUSD from Mercancias.
        ''' </summary>
        Public Property TipoCambioUSD As Decimal
        Public Property TotalUSD As Decimal
        ''' <summary>
        ''' The four party objects are created with the header, so their members can be set without
        ''' a null check unless a caller replaces them.
        ''' </summary>
        Public Property Emisor As New CLS_Emisor
        Public Property Propietario As New CLS_Propietario
        Public Property Receptor As New CLS_Receptor
        Public Property Destinatario As New CLS_Destinatario
        ''' <summary>
        ''' Mercancias starts as an empty list rather than Nothing, so it can be looped over or
        ''' added to at once.
        ''' </summary>
        Public Property Mercancias As New List(Of CLS_Mercancia)
        Public Property OperacionId As Integer
        Public Property OperacionBookId As Integer
        Public Property OperacionGenericId As Integer
    End Class

    ''' <summary>
    ''' Issuer data of the complement; the RFC and name stay in the CFDI itself.
    ''' </summary>
    Public Class CLS_Emisor
        ''' <summary>
        ''' Only Curp gets a column name here. The address has its own FieldNames in
        ''' CLS_DomicilioEmisor.
        ''' </summary>
        Public Class FieldNames
            ''' <summary>
            ''' The property is Curp but the column is EmisorCurp, the same name as
            ''' CLS_ReciboInfo.FieldNames.EmisorCurp.
            ''' </summary>
            Public Overridable ReadOnly Property Curp As String = "EmisorCurp"
        End Class

        Public Property Curp As String = String.Empty
        Public Property Domicilio As New CLS_DomicilioEmisor
    End Class

    ''' <summary>
    ''' Owner of the goods, when it is not the issuer.
    ''' </summary>
    Public Class CLS_Propietario
        Public Class FieldNames
            ''' <summary>
            ''' Member PropietarioNumRegIdTrib names the column for property NumRegIdTrib. This is
            ''' the only FieldNames member here whose name differs from its property.
            ''' </summary>
            Public Overridable ReadOnly Property PropietarioNumRegIdTrib As String = "PropietarioNumRegIdTrib"
            Public Overridable ReadOnly Property ResidenciaFiscal As String = "PropietarioResidenciaFiscal"
        End Class

        Public Property NumRegIdTrib As String = String.Empty
        Public Property ResidenciaFiscal As String = String.Empty
    End Class

    ''' <summary>
    ''' The receiver's Curp and NumRegIdTrib map to Receptor-prefixed columns, which keeps them
    ''' apart from the Emisor and Propietario columns.
    ''' </summary>
    Public Class CLS_Receptor
        Public Class FieldNames
            Public Overridable ReadOnly Property Curp As String = "ReceptorCurp"
            Public Overridable ReadOnly Property NumRegIdTrib As String = "ReceptorNumRegIdTrib"
        End Class

        Public Property Curp As String = String.Empty
        Public Property NumRegIdTrib As String = String.Empty
        ''' <summary>
        ''' Domicilio starts as a new CLS_DomicilioReceptor, so address parts can be set directly.
        ''' </summary>
        Public Property Domicilio As New CLS_DomicilioReceptor
    End Class

    ''' <summary>
    ''' Issuer address. Its columns carry the "Emisor" prefix, like CLS_DomicilioReceptor's
    ''' carry "Receptor", so the three addresses share one header table.
    ''' </summary>
    Public Class CLS_DomicilioEmisor
        ''' <summary>
        ''' Each column is the property name with the Emisor prefix. For example, Calle maps to
        ''' EmisorCalle and CodigoPostal to EmisorCodigoPostal.
        ''' </summary>
        Public Class FieldNames
            Public Overridable ReadOnly Property Calle As String = "EmisorCalle"
            Public Overridable ReadOnly Property NumeroExterior As String = "EmisorNumeroExterior"
            Public Overridable ReadOnly Property NumeroInterior As String = "EmisorNumeroInterior"
            Public Overridable ReadOnly Property Colonia As String = "EmisorColonia"
            Public Overridable ReadOnly Property Localidad As String = "EmisorLocalidad"
            Public Overridable ReadOnly Property Referencia As String = "EmisorReferencia"
            Public Overridable ReadOnly Property Municipio As String = "EmisorMunicipio"
            Public Overridable ReadOnly Property Estado As String = "EmisorEstado"
            Public Overridable ReadOnly Property Pais As String = "EmisorPais"
            Public Overridable ReadOnly Property CodigoPostal As String = "EmisorCodigoPostal"
        End Class

        ''' <summary>
        ''' Every address part starts as String.Empty, so they can be trimmed or joined without a
        ''' null check.
        ''' </summary>
        Public Property Calle As String = String.Empty
        Public Property NumeroExterior As String = String.Empty
        Public Property NumeroInterior As String = String.Empty
        Public Property Colonia As String = String.Empty
        Public Property Localidad As String = String.Empty
        Public Property Referencia As String = String.Empty
        Public Property Municipio As String = String.Empty
        Public Property Estado As String = String.Empty
        Public Property Pais As String = String.Empty
        Public Property CodigoPostal As String = String.Empty
    End Class

End Namespace
