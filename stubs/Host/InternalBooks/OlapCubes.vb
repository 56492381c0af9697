' Stands in for the host's registered OLAP cubes (eBook InternalBooks CLS_OLAPCube): rows of the stand-in's host_olapcubes table.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks
    Public Class CLS_OLAPCubeInfo
        Public Property Id As Integer
        Public Property Name As String
        Public Property Description As String
        Public Property ReportSourceId As Integer
        Public Property AllowExportExcel As Boolean
        Public Property AllowPrintPreview As Boolean
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.InternalBooks
    Public Class CLS_OLAPCube
        Public Property ConnectionString As String

        ''' <summary>The cubes equal to Info in every field set on it; Nothing when none.</summary>
        Public Function FindBy(Info As EntityObjects.InternalBooks.CLS_OLAPCubeInfo) As List(Of EntityObjects.InternalBooks.CLS_OLAPCubeInfo)
            Return Find(ConnectionString, Info)
        End Function

        Public Function Save(Info As EntityObjects.InternalBooks.CLS_OLAPCubeInfo) As Integer
            Return Store(ConnectionString, Info)
        End Function
    End Class
End Namespace
