Imports System.Reflection
Imports Microsoft.Win32
Imports Xunit

' Status and the registry are shared by all tests: they run one at a time, in one collection.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The start-up runs once a process, on an empty registry: this fixture runs it before any test
''' and keeps what it found.
''' </summary>
Public Class StartUp
    Friend ReadOnly HardwareID As String
    Friend ReadOnly EvaluationTimeCurrent As Integer
    Friend ReadOnly Expired As Boolean
    Friend ReadOnly StoredFirstRun As Object
    Friend ReadOnly RecheckTimer As Object

    Public Sub New()
        Bootstrapper.Initializer.ForgotConnection()
        HardwareID = License.Status.HardwareID
        EvaluationTimeCurrent = License.Status.Evaluation_Time_Current
        Expired = License.Status.Expired
        RecheckTimer = GetType(Core.LicenseProvider2).GetNestedType("ClassImporterSchema", BindingFlags.NonPublic).GetField("m_AdvisorWrapper", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Licensing")
            StoredFirstRun = key.GetValue("FirstRun")
        End Using
    End Sub

    ' Each write takes a key of its own: under Mono a key that the check has closed can no longer
    ' be written through another handle.
    Friend Shared Sub StoreFirstRun(ByVal value As Object)
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Licensing")
            key.SetValue("FirstRun", value)
        End Using
    End Sub
End Class

<CollectionDefinition("Licensing")>
Public Class LicensingCollection
    Implements ICollectionFixture(Of StartUp)
End Class

<Collection("Licensing")>
Public Class StartUpTests
    Private ReadOnly startUp As StartUp

    Public Sub New(ByVal startUp As StartUp)
        Me.startUp = startUp
    End Sub

    <Fact>
    Public Sub FirstStartFillsStatusAndStoresTheFirstRun()
        Assert.Equal(Interop.StringCodec.LicenseCrypto.GetHardwareId(True, True, True, True), startUp.HardwareID)
        Assert.Equal(0, startUp.EvaluationTimeCurrent)
        Assert.False(startUp.Expired)
        Assert.NotNull(startUp.RecheckTimer)
        Dim firstRun As DateTime = Interop.StringCodec.DecodeDate(CStr(startUp.StoredFirstRun))
        Assert.InRange(DateTime.Now - firstRun, TimeSpan.Zero, TimeSpan.FromMinutes(5))
    End Sub

    <Fact>
    Public Sub LoadingFormOpensWithItsIcon()
        Using loading As New Ui.LoadingForm()
            loading.Show()
            Assert.Equal("loading...", loading.Text)
            Assert.Equal(16, loading.Icon.Width)
            loading.Close()
        End Using
    End Sub
End Class
