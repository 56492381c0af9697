Namespace DataLayer
    ''' <summary>
    ''' The module's data objects' base: the host's base of data objects under the module's own name.
    ''' </summary>
    Public Class CLS_BaseDataObject
        Inherits CoreFoundation.Common.DataLayer.CLS_BaseDataObject
    End Class
End Namespace
