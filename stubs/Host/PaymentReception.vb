' Stands in for small host pieces the payment-reception classes name: option enums, the Facturak general configuration, the accounting-system registry, the policy entry and the Estuder log.
Namespace LORVAVEX.MINETRA.Core.Variables.CFDI
    Public Enum eCFDIVersion
        v3_2 = 2
        v3_3 = 3
    End Enum
    ''' <summary>The satellite a button launches: Guardata is 0.</summary>
    Public Enum eSatellite
        Guardata = 0
        AuditaNET = 1
    End Enum
End Namespace

Namespace LORVAVEX.MINETRA.Core.ProcesosVarios
    Public Enum enumModule
        Polizas
    End Enum
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Facturak
    ''' <summary>The invoicing general configuration the host keeps loaded.</summary>
    Public Module MOD_FacturakGlobals
        Public gGeneralConfig As New CLS_FacturakConfigInfo
    End Module
    Public Class CLS_FacturakConfigInfo
        Public Property CFDVersion As Integer
        Public Property RegimenFiscal As String = ""
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks
    Public Class CLS_AccountingSystemInfo
        Public Property Id As Integer
        Public Property Code As String
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.InternalBooks
    ''' <summary>The accounting systems registered in the stand-in (none unless a test stores one).</summary>
    Public Class CLS_AccountingSystemBAL
        Public Property ConnectionString As String
        Public Function GetEntityObjects(Code As String) As EntityObjects.InternalBooks.CLS_AccountingSystemInfo
            Return DataLayer.HostRegistry.Find(ConnectionString, New EntityObjects.InternalBooks.CLS_AccountingSystemInfo With {.Code = Code})?.First
        End Function
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.DefaultBooks
    ''' <summary>One line of an accounting policy.</summary>
    Public Class CLS_PolizaInfo
        Public Property CveCtaContable As String
        Public Property ReferPoliza As String
        Public Property NumReferencia As String
        Public Property SerieReferencia As String
        Public Property Moneda As String
        Public Property RFCxml As String
        Public Property UUIDxml As String
        Public Property Credito As Double
        Public Property Paridad As Double
        Public Property MontoXML As Double
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
    Public Class CLS_BitacoraInfo
        Public Enum eType
            Estudiantes
        End Enum
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer
    ''' <summary>The host's activity log: written to the trace.</summary>
    Public Class CLS_Bitacora
        Public Sub PushBitacora(UserId As Integer, Type As EntityObjects.CLS_BitacoraInfo.eType, Message As String)
            Trace.WriteLine($"{UserId} {Type}: {Message}")
        End Sub
    End Class
End Namespace
