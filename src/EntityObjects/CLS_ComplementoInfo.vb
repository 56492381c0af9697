' Groups a CLS_VehiculoUsadoInfo and a CLS_ComercioExteriorInfo under one object. Neither field
' has an initializer, so both properties return Nothing until assigned, and callers must check
' before using them.
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.Complementos
Namespace EntityObjects
Public Class CLS_ComplementoInfo
    Private _VehiculoUsado As CLS_VehiculoUsadoInfo
    Private _CCE As CLS_ComercioExteriorInfo

    Public Property VehiculoUsado() As CLS_VehiculoUsadoInfo
        Get
            Return _VehiculoUsado
        End Get
        Set(ByVal value As CLS_VehiculoUsadoInfo)
            _VehiculoUsado = value
        End Set
    End Property

    Public Property CCE() As CLS_ComercioExteriorInfo
        Get
            Return _CCE
        End Get
        Set(ByVal value As CLS_ComercioExteriorInfo)
            _CCE = value
        End Set
    End Property
End Class
End Namespace
