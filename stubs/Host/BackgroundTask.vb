' Stands in for the host's background-task channel (PROCNASA.BackgroundTask): progress events a screen would show.
Namespace LORVAVEX.PROCNASA.BackgroundTask
    Public Class CLS_BackgroundResponseInfo
        Public Property StepCustom As String
        Public Property MssgGral As String
        Public Property MssgDet As String
        Public Property IntValue As Integer
        Public Property StrValue As String
        Public Property BoolValue As Boolean
        Public Property Obj As Object
        Public Property TableValue As DataTable
        Public Property MssgError As String
    End Class

    Public Class CLS_BackgroundCallBack
        Public Event Progress(Info As CLS_BackgroundResponseInfo)
        Public Property CancellationPending As Boolean

        Public Sub FireEvent(Info As CLS_BackgroundResponseInfo)
            RaiseEvent Progress(Info)
        End Sub
    End Class
End Namespace
