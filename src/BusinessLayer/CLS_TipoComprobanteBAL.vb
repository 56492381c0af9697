Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Namespace BusinessLayer
    ''' <summary>Business layer over CLS_TipoComprobanteDAO (the eFact_OperType book).</summary>
    Public Class CLS_TipoComprobanteBAL
        Protected m_TipoComprobanteDAO As New CLS_TipoComprobanteDAO

        ''' <summary>The document type whose row number is TipoOperacion; Nothing when there is none.</summary>
        Public Function GetTipoComprobante(TipoOperacion As Integer) As CLS_TipoComprobanteInfo
            Return m_TipoComprobanteDAO.GetTipoComprobante(TipoOperacion)
        End Function
    End Class
End Namespace
