''' <summary>
''' The module's wait form, shown by SplashScreenManager while the module verifies its structure.
''' </summary>
Public Class WaitForm1
    Inherits DevExpress.XtraWaitForm.WaitForm
End Class
