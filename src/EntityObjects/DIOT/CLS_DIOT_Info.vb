' Defines the Pedimentos enumeration of numeric codes, grouped in blocks starting at 501, 520,
' 551, 701 and 1000.
Namespace EntityObjects.DIOT
Public Class CLS_DIOT_Info

    Public Enum Pedimentos
        ''' <summary>
        ''' Members without an explicit value count on by one from the previous member, so
        ''' Transporte is 502, Descargos 512 and Sel 1002.
        ''' </summary>
        DatosGenerales = 501
        Transporte
        Guias
        Contenedores
        Facturas
        Fechas
        CasosPedimento
        CuentasAduanerasPedimento
        Tasas
        Contribuciones
        Observaciones
        Descargos

        Destinatario = 520

        Partidas = 551
        Mercancias
        Permisos
        IdentificadoresNivelPartida
        CuentasAduanerasGarantia
        TasaNivelPartida
        ContribucionesNivelPartida
        ObservacionesNivelPartida

        Rectificaciones = 701
        DiferenciasContribuciones

        Inci = 1000
        Resumen
        Sel

    End Enum

End Class
End Namespace
