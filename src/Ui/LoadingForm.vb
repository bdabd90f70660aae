' Form whose constructor makes the Bootstrapper call, then builds its controls.
Namespace Ui
Friend Partial Class LoadingForm : Inherits Form

    Public Sub New()
        MyBase.New()
        Bootstrapper.Initializer.ForgotConnection()

        InitializeComponent()
    End Sub

End Class
End Namespace
