Imports System.ComponentModel

''' <summary>
''' Does the host program's part: a licensed class whose constructor runs the start-up check and
''' asks LicenseManager for its licence, as the program's own constructors do.
''' </summary>
<LicenseProvider(GetType(Core.LicenseProvider2))>
Friend Class LicensedWindow
    Public Sub New()
        Bootstrapper.Initializer.ForgotConnection()
        LicenseManager.Validate(GetType(LicensedWindow), Me)
    End Sub
End Class

Module Program
    Function Main() As Integer
        Try
            Dim window As New LicensedWindow()
        Catch ex As LicenseException
            Console.WriteLine("Refused: " & ex.Message)
            Return 1
        End Try

        Console.WriteLine("HardwareID: " & Licensing.License.Status.HardwareID)
        Console.WriteLine("Licensed: " & Licensing.License.Status.Licensed)
        Console.WriteLine("Evaluation: " & Licensing.License.Status.Evaluation_Time_Current & " of " & Licensing.License.Status.Evaluation_Time & " " & Licensing.License.Status.Evaluation_Type.ToString())
        Console.WriteLine("Expired: " & Licensing.License.Status.Expired)
        For Each pair As DictionaryEntry In Licensing.License.Status.KeyValueList
            Console.WriteLine(pair.Key & "=" & pair.Value)
        Next
        Return 0
    End Function
End Module
