Imports System.ComponentModel
Imports System.IO
Imports Microsoft.Win32

Namespace Core

Partial Friend Class LicenseProvider2

    ''' <summary>
    ''' The starts are counted once a process, by its first check.
    ''' </summary>
    Private Shared usesCounted As Boolean = False

    ''' <summary>
    ''' Refreshes License.Status and returns True when no lock that is on is exceeded.
    ''' </summary>
    Friend Shared Function GetCurrentState() As Boolean
        Dim state As Boolean = True
        ReadConnection(RestartConnection(True, True, True, True))
        ' Reset on every check; ApplyLicense passes True to this member only at its end, so an
        ' absent or refused licence leaves it False.
        CancelConnection(False)

        ' The licence file: Licensing.license beside Licensing.dll.
        Dim licenseFile As String = Path.ChangeExtension(GetType(LicenseProvider2).Assembly.Location, ".license")
        ' When PublishComposer does not hold for the path, Status keeps its evaluation settings.
        If PublishComposer(licenseFile) Then
            Try
                ' With 200 unsigned bytes, Status.License holds them but ReadLicense returns
                ' Nothing, so Licensed stays False and the evaluation goes on.
                ChangeConnection(FlushConnection(File.ReadAllText(licenseFile)))
                ApplyLicense(DirectCast(RemoveComposer(), Interop.StringCodec.LicenseCrypto).ReadLicense(License.Status.License))
            Catch ex As FormatException
                ' Not Base64: the licence does not apply and the evaluation goes on.
            End Try
        End If

        ' One key serves FirstRun and Uses; the Finally passes it to CallConnection even when a
        ' step throws.
        Dim key As Object = CheckConnection(Registry.CurrentUser, "Software\" & GetType(LicenseProvider2).Assembly.GetName().Name)
        Try
            If License.Status.Evaluation_Lock_Enabled Then
                Dim stored As Object = PopComposer(key, "FirstRun")
                Dim firstRun As DateTime = DateTime.Now
                ' Only the first check stores FirstRun, so the evaluation runs from the first
                ' start.
                If stored Is Nothing Then
                    CustomizeComposer(key, "FirstRun", InsertConnection(firstRun))
                Else
                    firstRun = RevertComposer(stored)
                End If
                Dim elapsed As TimeSpan = DateTime.Now - firstRun
                ' With Days and a FirstRun 31 days back, Evaluation_Time_Current is 31, above 30,
                ' so the state is False; the lock test refuses a FirstRun 32 days ahead too.
                Dim amount As Double = If(License.Status.Evaluation_Type = License.EvaluationType.Days, elapsed.TotalDays, elapsed.TotalMinutes)
                ValidateConnection(CompareConnection(PostConnection(CDec(amount))))
                If CalcConnection(CloneConnection(License.Status.Evaluation_Time_Current), CloneConnection(License.Status.Evaluation_Time)) Then
                    state = False
                End If
            End If

            If License.Status.Number_Of_Uses_Lock_Enable Then
                Dim uses As Integer = InitConnection(PrintConnection(PopComposer(key, "Uses")))
                ' Counted once a process: the uses test sees 1 after both of its checks.
                If Not usesCounted Then
                    usesCounted = True
                    uses += 1
                    CustomizeComposer(key, "Uses", ConnectComposer(uses.ToString()))
                End If
                SetConnection(uses)
                ' CalcConnection holds when the first value exceeds the second: 1 use refuses
                ' under a limit of 0 and passes under a limit of 1.
                If CalcConnection(CloneConnection(uses), CloneConnection(License.Status.Number_Of_Uses)) Then
                    state = False
                End If
            End If
        Finally
            CallConnection(key)
        End Try

        ' A date of yesterday refuses, one of tomorrow passes.
        If License.Status.Expiration_Date_Lock_Enable AndAlso FillConnection(DateTime.Now, License.Status.Expiration_Date) > 0 Then
            state = False
        End If

        If License.Status.Number_Of_Instances_Lock_Enable Then
            ' The count includes this process, so a limit of 0 refuses.
            Dim running As Process() = DirectCast(VerifyConnection(DefineConnection(InterruptConnection())), Process())
            If CalcConnection(CloneConnection(running.Length), CloneConnection(License.Status.Number_Of_Instances)) Then
                state = False
            End If
        End If
        Return state
    End Function

    ''' <summary>
    ''' A verified licence applies where its hardware lock holds: its pairs go to KeyValueList, the
    ''' evaluation ends, and each lock that it names is turned on with its value.
    ''' </summary>
    Private Shared Sub ApplyLicense(ByVal values As Hashtable)
        ' Nothing means a licence too short to hold text or one whose signature fails; the
        ' evaluation goes on.
        If values Is Nothing Then
            Return
        End If
        Dim licenseHardwareId As String = If(CStr(values("HardwareID")), "")
        SelectConnection(licenseHardwareId)
        ' The hardware lock is on only when the licence names a HardwareID, so a licence without
        ' one applies on any machine.
        EnableConnection(licenseHardwareId <> "")
        ' A mismatch returns before any pair is copied and before the final True, so the licence
        ' does not apply.
        If License.Status.Hardware_Lock_Enabled AndAlso UpdateConnection(StartConnection(licenseHardwareId)) <> UpdateConnection(StartConnection(License.Status.HardwareID)) Then
            Return
        End If

        Dim list As SortedList = DirectCast(InstantiateConnection(), SortedList)
        VisitConnection(list)
        Dim pairs As Object = ManageConnection(values)
        While RateConnection(pairs)
            list(PushConnection(pairs)) = DestroyConnection(pairs)
        End While
        MoveConnection(False)
        If values.ContainsKey("Expiration_Date") Then
            DeleteConnection(True)
            ' Read in the invariant culture, so regional settings do not change the date.
            MapConnection(DateTime.Parse(CStr(values("Expiration_Date")), Globalization.CultureInfo.InvariantCulture))
        End If
        If values.ContainsKey("Number_Of_Uses") Then
            ReflectConnection(True)
            AwakeConnection(InitConnection(values("Number_Of_Uses")))
        End If
        If values.ContainsKey("Number_Of_Instances") Then
            RegisterConnection(True)
            FindConnection(InitConnection(values("Number_Of_Instances")))
        End If
        CancelConnection(True)
    End Sub

    ''' <summary>
    ''' Sets Expired; at start-up (source 0) a valid state starts the re-check. Throws
    ''' LicenseException when the provider grants no licence.
    ''' </summary>
    Friend Shared Sub ValidateState(ByVal state As Boolean, ByVal source As Integer)
        ' Expired is the opposite of the state.
        CreateConnection(Not state)
        ' Only a valid state at start-up builds the re-check; the start-up test finds
        ' m_AdvisorWrapper set afterwards.
        If state AndAlso source = 0 Then
            Dim recheck As New ClassImporterSchema()
        End If
        ' An Expired state makes GetLicense throw here, as the test with source 1 shows.
        LicenseManager.Validate(GetType(FieldExceptionConsumer))
    End Sub

    Public Overrides Function GetLicense(ByVal context As LicenseContext, ByVal type As Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As System.ComponentModel.License
        If Not License.Status.Expired Then
            ' Unexpired requests are granted; the key is the licence's Base64 only when Licensed,
            ' else empty.
            Return New AccountWrapper(instance, If(License.Status.Licensed, Convert.ToBase64String(License.Status.License), ""))
        End If
        ' IsValid asks without exceptions and gets Nothing, hence False.
        If allowExceptions Then
            ' Under Mono, LicenseException(type, Nothing) throws NullReferenceException itself.
            If instance Is Nothing Then
                Throw New LicenseException(type)
            End If
            Throw New LicenseException(type, instance)
        End If
        Return Nothing
    End Function
End Class

End Namespace
