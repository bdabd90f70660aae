Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports Xunit

''' <summary>
''' The attribute sends LicenseManager's requests for this type to LicenseProvider2.
''' </summary>
<LicenseProvider(GetType(Core.LicenseProvider2))>
Public Class LicensedPart
End Class

''' <summary>
''' Joins the collection whose StartUp fixture ran the start-up check before any test here.
''' </summary>
<Collection("Licensing")>
Public Class LockTests
    Private ReadOnly startUp As StartUp

    Public Sub New(ByVal startUp As StartUp)
        Me.startUp = startUp
    End Sub

    <Fact>
    Public Sub EvaluationLockRefusesAFirstRunOlderThanTheAllowedTime()
        Try
            ' 31 days exceed the 30 allowed, so the state is False and Evaluation_Time_Current is
            ' 31.
            StartUp.StoreFirstRun(Interop.StringCodec.EncodeDate(DateTime.Now.AddDays(-31)))
            Assert.False(Core.LicenseProvider2.GetCurrentState())
            Assert.Equal(31, License.Status.Evaluation_Time_Current)
            ' Source 1 skips the re-check; the False state sets Expired and the provider refuses.
            Assert.Throws(Of LicenseException)(Sub() Core.LicenseProvider2.ValidateState(False, 1))
            Assert.True(License.Status.Expired)

            ' A clock set back counts as well.
            StartUp.StoreFirstRun(Interop.StringCodec.EncodeDate(DateTime.Now.AddDays(32)))
            Assert.False(Core.LicenseProvider2.GetCurrentState())
        Finally
            ' Puts back the FirstRun that start-up stored, and clears Expired, so the final check
            ' and later tests pass.
            StartUp.StoreFirstRun(startUp.StoredFirstRun)
            License.Status.Expired = False
        End Try
        Assert.True(Core.LicenseProvider2.GetCurrentState())
    End Sub

    <Fact>
    Public Sub UsesLockCountsStartsOnceAProcess()
        Try
            License.Status.Number_Of_Uses_Lock_Enable = True
            ' With the lock on and a limit of 0, the first count of 1 already exceeds it.
            License.Status.Number_Of_Uses = 0
            Assert.False(Core.LicenseProvider2.GetCurrentState())
            Assert.Equal(1, License.Status.Number_Of_Uses_Current)
            License.Status.Number_Of_Uses = 1
            ' The second check does not count again, so 1 stays within a limit of 1.
            Assert.True(Core.LicenseProvider2.GetCurrentState())
            Assert.Equal(1, License.Status.Number_Of_Uses_Current)
        Finally
            License.Status.Number_Of_Uses_Lock_Enable = False
        End Try
    End Sub

    <Fact>
    Public Sub InstancesLockCountsThisProcess()
        Try
            License.Status.Number_Of_Instances_Lock_Enable = True
            License.Status.Number_Of_Instances = 0
            ' This process alone exceeds a limit of 0; 1000 lies above the processes counted here.
            Assert.False(Core.LicenseProvider2.GetCurrentState())
            License.Status.Number_Of_Instances = 1000
            Assert.True(Core.LicenseProvider2.GetCurrentState())
        Finally
            License.Status.Number_Of_Instances_Lock_Enable = False
        End Try
    End Sub

    <Fact>
    Public Sub ExpirationDateLockRefusesAfterTheDate()
        Try
            License.Status.Expiration_Date_Lock_Enable = True
            ' A date one day past refuses, one day ahead passes.
            License.Status.Expiration_Date = DateTime.Now.AddDays(-1)
            Assert.False(Core.LicenseProvider2.GetCurrentState())
            License.Status.Expiration_Date = DateTime.Now.AddDays(1)
            Assert.True(Core.LicenseProvider2.GetCurrentState())
        Finally
            License.Status.Expiration_Date_Lock_Enable = False
        End Try
    End Sub

    <Fact>
    Public Sub LicenceFileThatDoesNotVerifyLeavesTheEvaluationGoing()
        Dim licenseFile As String = Path.ChangeExtension(GetType(Core.LicenseProvider2).Assembly.Location, ".license")
        Dim unsigned As Byte() = Enumerable.Range(0, 200).Select(Function(index) CByte(index)).ToArray()
        Try
            ' Text that is not Base64 ends in the FormatException that GetCurrentState catches.
            File.WriteAllText(licenseFile, "not Base64!")
            Assert.True(Core.LicenseProvider2.GetCurrentState())
            Assert.False(License.Status.Licensed)

            ' Well-formed Base64 of 200 bytes reaches ReadLicense, whose signature check fails, so
            ' nothing of the licence applies.
            File.WriteAllText(licenseFile, Convert.ToBase64String(unsigned))
            Assert.True(Core.LicenseProvider2.GetCurrentState())
            Assert.Equal(unsigned, License.Status.License)
            Assert.False(License.Status.Licensed)
            Assert.True(License.Status.Evaluation_Lock_Enabled)
        Finally
            ' Deleting the file leaves later tests without a licence.
            File.Delete(licenseFile)
        End Try
    End Sub

    <Fact>
    Public Sub LicenseManagerGrantsInEvaluationAndRefusesOnceExpired()
        ' Validate gives the provider an instance; with no licence the key is empty.
        Dim granted = LicenseManager.Validate(GetType(LicensedPart), New LicensedPart())
        Assert.Equal("", granted.LicenseKey)
        Try
            License.Status.Expired = True
            ' IsValid asks without exceptions, so the refusal comes back as False.
            Assert.False(LicenseManager.IsValid(GetType(LicensedPart)))
            ' Validate asks with exceptions and an instance, so the refusal is thrown.
            Assert.Throws(Of LicenseException)(Sub() LicenseManager.Validate(GetType(LicensedPart), New LicensedPart()))
        Finally
            License.Status.Expired = False
        End Try
    End Sub

    <Fact>
    Public Sub RecheckSetsExpiredWithoutThrowing()
        ' The re-check type is private and nested, so reflection reaches it and its
        ' CalculateWrapper.
        Dim schemaType As Type = GetType(Core.LicenseProvider2).GetNestedType("ClassImporterSchema", BindingFlags.NonPublic)
        Dim recheck As Object = Activator.CreateInstance(schemaType, True)
        Try
            License.Status.Expiration_Date_Lock_Enable = True
            License.Status.Expiration_Date = DateTime.Now.AddDays(-1)
            ' One call runs one re-check: Expired turns True and nothing is thrown.
            schemaType.GetMethod("CalculateWrapper", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(recheck, New Object() {Nothing})
            Assert.True(License.Status.Expired)
        Finally
            License.Status.Expiration_Date_Lock_Enable = False
            License.Status.Expired = False
        End Try
    End Sub
End Class
