Namespace EntityObjects.Multiempresa
    ''' <summary>
    ''' Log of one multi-company import run (book BitacoraMultiempresa); details are its rows.
    ''' </summary>
    Public Class CLS_BitacoraMultiempresa_Info
        Public Property Id As Integer
        Public Property FechaEjecucion As Date
        Public Property FechaTerminacion As Date
        Public Property FechaInicio As Date
        Public Property FechaFin As Date
        Public Property RFC As String
        Public Property NumBuscados As Integer
        Public Property NumError As Integer
        Public Property NumImportados As Integer
        Public Property details As List(Of detailsInfo)

        ''' <summary>
        ''' One imported file. Status is "OK" or "ERROR".
        ''' </summary>
        Public Class detailsInfo
            Public Property UUID As String
            Public Property FechaCreacion As Date
            Public Property RealizadoPor As String
            Public Property Archivo As String
            Public Property RFCEmpresa As String
            Public Property Mensaje As String
            Public Property Status As String
        End Class
    End Class
End Namespace
