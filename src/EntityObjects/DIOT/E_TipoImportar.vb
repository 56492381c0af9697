Namespace EntityObjects.DIOT
    ''' <summary>
    ''' Kinds of customs data file, numbered like the file names and CLS_DIOT_Info.Pedimentos
    ''' ("..._501.asc" is Datos_generales). Callers compare them with the detected type text.
    ''' </summary>
    Public Enum E_TipoImportar
        Datos_generales = 501
        Transporte_de_mercancias
        Guias
        Contenedores
        Facturas
        Fechas_pedimentos
        Casos_pedimentos
        Cuentas_aduaneras_de_garantia
        Tasas
        Contribuciones
        Observaciones
        Descargo_de_mercancias
        Destinatario_mercancia = 520
        Partidas = 551
        Mercancias
        Permisos
        Identificadores_del_nivel_partida
        Cuentas_aduaneras_de_garantia_nivel_partida
        Tasas_nivel_partida
        Contribuciones_nivel_partida
        Observaciones_nivel_partida
        Rectificaciones = 701
        Diferencias_de_contribuciones
    End Enum
End Namespace
