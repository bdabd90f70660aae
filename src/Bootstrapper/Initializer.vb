Namespace Bootstrapper

''' <summary>
''' Runs the start-up check once a process, from the first constructor that calls it.
''' </summary>
Friend NotInheritable Class Initializer
    Private Shared started As Boolean = False

    ''' <summary>
    ''' The first call shows the loading window while the check runs; every later call, and those
    ''' that the check itself causes, return at once. A refused licence leaves its
    ''' LicenseException to the caller.
    ''' </summary>
    Friend Shared Sub ForgotConnection()
        If started Then
            Return
        End If
        started = True

        Dim loading As New Ui.LoadingForm()
        loading.Show()
        Try
            Core.LicenseProvider2.ValidateState(Core.LicenseProvider2.GetCurrentState(), 0)
        Finally
            Core.LicenseProvider2.PrepareConnection(loading)
        End Try
    End Sub
End Class

End Namespace
