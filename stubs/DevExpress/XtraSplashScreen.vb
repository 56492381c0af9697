' Stands in for DevExpress XtraSplashScreen: the wait form is kept as state only, no window is shown.
Namespace DevExpress.XtraSplashScreen
    Public Class SplashScreenManager
        Public Shared Property [Default] As SplashScreenManager
        Public Property IsSplashFormVisible As Boolean
        Public Property Description As String

        Public Shared Sub ShowForm(ParentForm As System.Windows.Forms.Form, SplashFormType As Type, UseFadeIn As Boolean, UseFadeOut As Boolean, ThrowExceptionIfAlreadyOpened As Boolean)
            [Default] = New SplashScreenManager With {.IsSplashFormVisible = True}
        End Sub

        Public Sub ShowWaitForm()
            IsSplashFormVisible = True
        End Sub

        Public Sub CloseWaitForm()
            IsSplashFormVisible = False
        End Sub

        Public Sub SetWaitFormDescription(Text As String)
            Description = Text
        End Sub
    End Class
End Namespace

Namespace DevExpress.XtraWaitForm
    ''' <summary>A wait form: only its type is used, to name the form SplashScreenManager shows.</summary>
    Public Class WaitForm
        Inherits System.Windows.Forms.Form
    End Class
End Namespace
