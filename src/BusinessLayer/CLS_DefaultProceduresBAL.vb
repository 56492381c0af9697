Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer

Namespace BusinessLayer
    ''' <summary>
    ''' The module's default stored procedures; its data access is CLS_DefaultProceduresDAL.
    ''' </summary>
    Public Class CLS_DefaultProceduresBAL
        Public Sub VerifyBulkUploadProcedure()
            Call New CLS_DefaultProceduresDAL().VerifyBulkUploadProcedure()
        End Sub
    End Class
End Namespace
