' Holds the licensing helpers of LicenseProvider2. Most of its shared one-line helpers wrap a
' single registry, file, process, string, date, codec or License.Status call behind Object
' parameters. It also holds a xorshift random generator, a class tied to this provider through
' LicenseProviderAttribute, a class whose timer triggers a delayed state check, and a License
' subclass that carries a key string. The helpers keep no state of their own; the shared state
' they touch is License.Status and whatever registry keys or objects callers pass in. The
' generator's output methods all advance the same four state words, so interleaving calls changes
' every later value.
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Microsoft.Win32

Namespace Core

Partial Friend Class LicenseProvider2
    Inherits System.ComponentModel.LicenseProvider

    ''' <summary>
    ''' Each helper from here casts its Object arguments with DirectCast before its one call, so an
    ''' argument of the wrong type raises InvalidCastException before anything runs.
    ''' </summary>
    Friend Shared Function CountComposer(ByVal init As Object) As Object
        Return DirectCast(init, RegistryKey).GetSubKeyNames()
    End Function

    Friend Shared Function RemoveComposer() As Object
        Return Interop.StringCodec.LicenseCrypto.GetInstance()
    End Function

    Friend Shared Function AssetComposer(ByVal reference As Object) As Object
        ' Joins the elements with no separator, so {"ab", "cd"} gives "abcd".
        Return String.Concat(DirectCast(reference, String()))
    End Function

    Friend Shared Function PublishComposer(ByVal first As Object) As Boolean
        ' File.Exists returns False rather than throwing for a missing, empty or inaccessible
        ' path.
        Return File.Exists(DirectCast(first, String))
    End Function

    Friend Shared Function ForgotComposer(ByVal def As Object) As Object
        Return Interop.StringCodec.DecodeString(DirectCast(def, String))
    End Function

    Friend Shared Function PopComposer(ByVal instance As Object, ByVal visitor As Object) As Object
        ' GetValue gives Nothing when the key has no value of that name, so callers must test for
        ' Nothing before casting the result.
        Return DirectCast(instance, RegistryKey).GetValue(DirectCast(visitor, String))
    End Function

    Friend Shared Function ConnectComposer(ByVal last As Object) As Object
        Return Interop.StringCodec.EncodeString(DirectCast(last, String))
    End Function

    Friend Shared Sub CustomizeComposer(ByVal ident As Object, ByVal ivk As Object, ByVal filter As Object)
        ' SetValue needs a key opened for writing, such as one from CheckConnection; a key from
        ' ConcatConnection is opened read-only and makes this throw.
        DirectCast(ident, RegistryKey).SetValue(DirectCast(ivk, String), filter)
    End Sub

    Friend Shared Function RevertComposer(ByVal info As Object) As DateTime
        Return Interop.StringCodec.DecodeDate(DirectCast(info, String))
    End Function

    Friend Shared Function PrintConnection(ByVal setup As Object) As Object
        Return Interop.StringCodec.DecodeValue(DirectCast(setup, String))
    End Function

    Friend Shared Function InitConnection(ByVal value As Object) As Integer
        ' Convert.ToInt32 gives 0 for Nothing and throws FormatException for text that is not an
        ' integer, such as "12a".
        Return Convert.ToInt32(DirectCast(value, String))
    End Function

    Friend Shared Function CompareConnection(ByVal sum_res As Integer) As Integer
        ' Math.Abs throws OverflowException for Integer.MinValue, whose positive value does not
        ' fit in an Integer.
        Return Math.Abs(sum_res)
    End Function

    Friend Shared Function CloneConnection(ByVal key_High As Integer) As Decimal
        Return CDec(key_High)
    End Function

    Friend Shared Function PostConnection(ByVal spec As Decimal) As Integer
        ' Fix truncates toward zero before the conversion, so 2.9 gives 2 and -2.9 gives -2;
        ' values beyond the Integer range throw OverflowException.
        Return CInt(Fix(spec))
    End Function

    Friend Shared Function CalcConnection(ByVal value As Decimal, ByVal attr As Decimal) As Boolean
        ' The comparison is strict, so equal values return False.
        Return value > attr
    End Function

    Friend Shared Function InsertConnection(ByVal value As DateTime) As Object
        Return Interop.StringCodec.EncodeDate(value)
    End Function

    Friend Shared Function CheckConnection(ByVal ident As Object, ByVal cust As Object) As Object
        ' CreateSubKey opens the subkey if it exists or creates it otherwise, and returns it
        ' writable.
        Return DirectCast(ident, RegistryKey).CreateSubKey(DirectCast(cust, String))
    End Function

    Friend Shared Function ConcatConnection(ByVal i As Object, ByVal cfg As Object) As Object
        ' OpenSubKey opens read-only and returns Nothing when the subkey does not exist.
        Return DirectCast(i, RegistryKey).OpenSubKey(DirectCast(cfg, String))
    End Function

    Friend Shared Function StopConnection(ByVal reference As Object) As Integer
        Return DirectCast(reference, RegistryKey).ValueCount
    End Function

    Friend Shared Function CollectConnection(ByVal config As Object) As Object
        Return DirectCast(config, RegistryKey).GetValueNames()
    End Function

    Friend Shared Sub CallConnection(ByVal res As Object)
        ' After Close the key can no longer be read or written.
        DirectCast(res, RegistryKey).Close()
    End Sub

    Friend Shared Function FillConnection(ByVal value As DateTime, ByVal second As DateTime) As Integer
        ' Returns a negative number, zero or a positive number as the first date is earlier than,
        ' equal to or later than the second.
        Return DateTime.Compare(value, second)
    End Function

    ''' <summary>
    ''' With DefineConnection and VerifyConnection, the current process can be turned into its name
    ''' and then into every running process of that name, the current one included.
    ''' </summary>
    Friend Shared Function InterruptConnection() As Object
        Return Process.GetCurrentProcess()
    End Function

    Friend Shared Function DefineConnection(ByVal param As Object) As Object
        Return DirectCast(param, Process).ProcessName
    End Function

    Friend Shared Function VerifyConnection(ByVal param As Object) As Object
        Return Process.GetProcessesByName(DirectCast(param, String))
    End Function

    Friend Shared Function FlushConnection(ByVal reference As Object) As Object
        ' Throws FormatException when the text is not valid Base64.
        Return Convert.FromBase64String(DirectCast(reference, String))
    End Function

    Friend Shared Sub PrepareConnection(ByVal info As Object)
        DirectCast(info, Form).Close()
    End Sub

    Friend Shared Function LogoutConnection(ByVal asset As Object, ByVal ivk As Object) As Object
        ' Runs the constructor with the given argument array, whose length and types must match
        ' its parameters.
        Return DirectCast(asset, ConstructorInfo).Invoke(DirectCast(ivk, Object()))
    End Function

    ''' <summary>
    ''' This and the other Subs that assign a License.Status member write it directly with no
    ''' checks, so the last write is what every later reader of License.Status sees.
    ''' </summary>
    Friend Shared Sub CancelConnection(ByVal havekey As Boolean)
        License.Status.Licensed = havekey
    End Sub

    Friend Shared Function RestartConnection(ByVal getlast As Boolean, ByVal updatecol As Boolean, ByVal updateproc As Boolean, ByVal injectdef2 As Boolean) As Object
        ' The four flags pass through to GetHardwareId in the same order.
        Return Interop.StringCodec.LicenseCrypto.GetHardwareId(getlast, updatecol, updateproc, injectdef2)
    End Function

    Friend Shared Sub ReadConnection(ByVal instance As Object)
        License.Status.HardwareID = DirectCast(instance, String)
    End Sub

    Friend Shared Sub SelectConnection(ByVal instance As Object)
        License.Status.License_HardwareID = DirectCast(instance, String)
    End Sub

    Friend Shared Function InstantiateConnection() As Object
        Return License.Status.KeyValueList
    End Function

    Friend Shared Sub VisitConnection(ByVal info As Object)
        ' Clear empties the given list in place, so every holder of that reference sees it empty.
        DirectCast(info, SortedList).Clear()
    End Sub

    Friend Shared Function ManageConnection(ByVal value As Object) As Object
        ' Hashtable enumeration order is not defined, so callers must not rely on the order of
        ' keys.
        Return DirectCast(value, Hashtable).GetEnumerator()
    End Function

    Friend Shared Function PushConnection(ByVal config As Object) As Object
        Return DirectCast(config, IDictionaryEnumerator).Key
    End Function

    Friend Shared Function DestroyConnection(ByVal v As Object) As Object
        Return DirectCast(v, IDictionaryEnumerator).Value
    End Function

    Friend Shared Function RateConnection(ByVal def As Object) As Boolean
        ' MoveNext must return True before Key or Value may be read through PushConnection or
        ' DestroyConnection; reading them before the first MoveNext or after it returns False
        ' throws InvalidOperationException.
        Return DirectCast(def, IEnumerator).MoveNext()
    End Function

    Friend Shared Sub QueryConnection(ByVal setup As Object)
        ' Monitor.Exit throws SynchronizationLockException unless the calling thread holds the
        ' lock on this same object.
        Monitor.Exit(setup)
    End Sub

    Friend Shared Sub MoveConnection(ByVal outputitem As Boolean)
        License.Status.Evaluation_Lock_Enabled = outputitem
    End Sub

    Friend Shared Sub IncludeConnection(ByVal init_offset As Integer)
        License.Status.Evaluation_Time = init_offset
    End Sub

    Friend Shared Sub ResetConnection(ByVal value As License.EvaluationType)
        License.Status.Evaluation_Type = value
    End Sub

    Friend Shared Sub ValidateConnection(ByVal instance_count As Integer)
        License.Status.Evaluation_Time_Current = instance_count
    End Sub

    Friend Shared Sub EnableConnection(ByVal insertinfo As Boolean)
        License.Status.Hardware_Lock_Enabled = insertinfo
    End Sub

    Friend Shared Sub DeleteConnection(ByVal issetup As Boolean)
        License.Status.Expiration_Date_Lock_Enable = issetup
    End Sub

    Friend Shared Sub MapConnection(ByVal asset As DateTime)
        License.Status.Expiration_Date = asset
    End Sub

    Friend Shared Sub ReflectConnection(ByVal applyinstance As Boolean)
        License.Status.Number_Of_Uses_Lock_Enable = applyinstance
    End Sub

    Friend Shared Sub AwakeConnection(ByVal param_counter As Integer)
        License.Status.Number_Of_Uses = param_counter
    End Sub

    Friend Shared Sub SetConnection(ByVal firststart As Integer)
        License.Status.Number_Of_Uses_Current = firststart
    End Sub

    Friend Shared Sub RegisterConnection(ByVal allowres As Boolean)
        License.Status.Number_Of_Instances_Lock_Enable = allowres
    End Sub

    Friend Shared Sub FindConnection(ByVal init_offset As Integer)
        License.Status.Number_Of_Instances = init_offset
    End Sub

    Friend Shared Sub ChangeConnection(ByVal task As Object)
        License.Status.License = DirectCast(task, Byte())
    End Sub

    Friend Shared Function StartConnection(ByVal i As Object) As Object
        ' Trim removes only leading and trailing white space.
        Return DirectCast(i, String).Trim()
    End Function

    Friend Shared Function UpdateConnection(ByVal reference As Object) As Object
        ' ToUpper uses the current culture, so the same text can upper-case differently under
        ' different culture settings.
        Return DirectCast(reference, String).ToUpper()
    End Function

    Friend Shared Function ViewConnection(ByVal key As Object) As Object
        ' Relative paths resolve against the current working directory, so the result depends on
        ' where the process runs from.
        Return Path.GetFullPath(DirectCast(key, String))
    End Function

    Friend Shared Function PatchConnection(ByVal reference As Object) As Object
        ' Keeps only the part after the last directory separator, so "a\b\c.txt" gives "c.txt".
        Return Path.GetFileName(DirectCast(reference, String))
    End Function

    Friend Shared Function SearchConnection(ByVal def As Object) As Object
        ' Process.Start can return Nothing when no new process is started, for example when an
        ' existing one handles the request.
        Return Process.Start(DirectCast(def, String))
    End Function

    Friend Shared Function InvokeConnection(ByVal ident As Object, ByVal visitor As Object) As Object
        ' The second argument becomes the command-line arguments string of the started program.
        Return Process.Start(DirectCast(ident, String), DirectCast(visitor, String))
    End Function

    Friend Shared Sub CreateConnection(ByVal skipinfo As Boolean)
        License.Status.Expired = skipinfo
    End Sub

    Friend Shared Function PrintComposer() As Boolean
        ' Nothing Is Nothing is always True.
        Return Nothing Is Nothing
    End Function

    Friend Shared Function InitComposer() As Object
        ' Always returns Nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' Keeps a 128-bit state in four UInt32 words; every output method takes the same step, moving
    ''' the words down one place and computing a new m_W from the old m_X and m_W.
    ''' </summary>
    Friend NotInheritable Class XorShiftRandom
        Dim m_X As UInt32
        Dim m_Y As UInt32
        Dim m_Z As UInt32
        Dim m_W As UInt32

        Public Sub New()
            MyBase.New()
            Bootstrapper.Initializer.ForgotConnection()

            ' TickCount counts milliseconds since system start, so two instances created in the
            ' same tick yield the same sequence.
            Me.Seed(Environment.TickCount)
        End Sub
        Public Sub New(ByVal seed As Integer)
            MyBase.New()
            Bootstrapper.Initializer.ForgotConnection()

            Me.Seed(seed)
        End Sub

        Public Sub Seed(ByVal seed As Integer)
            ' Masking with a Long keeps the low 32 bits, so a negative seed such as -1 becomes
            ' 4294967295 instead of failing CUInt.
            Me.m_X = CUInt(seed And &HFFFFFFFFL)
            ' Only m_X depends on the seed and the other three words are fixed, so equal seeds
            ' always give equal sequences.
            m_Y = 842502087UI
            m_Z = 3579807591UI
            m_W = 273326509UI
        End Sub

        Public Function NextUInt() As UInt32
            ' UInt32 shifts drop bits moved past bit 31, so this step cannot overflow.
            Dim t As UInt32 = (Me.m_X Xor (Me.m_X << 11))
            m_X = m_Y
            m_Y = m_Z
            m_Z = m_W

            m_W = ((m_W Xor (m_W >> 19)) Xor (t Xor (t >> 8)))
            Return m_W
        End Function

        Public Function NextInt() As Integer
            Dim t As UInt32 = (Me.m_X Xor (Me.m_X << 11))
            m_X = m_Y
            m_Y = m_Z
            m_Z = m_W

            m_W = ((m_W Xor (m_W >> 19)) Xor (t Xor (t >> 8)))
            ' Masking with Integer.MaxValue clears bit 31, so the result lies from 0 to
            ' 2147483647.
            Return CInt(Integer.MaxValue And m_W)
        End Function

        ''' <summary>
        ''' The result lies from 0 to upperBound minus 1, and is 0 when upperBound is 0.
        ''' 4.656612873077393E-10 is 1/2^31, which scales the 31-bit value into [0, 1). For upperBound
        ''' 10 and a raw value of 1073741824, the result is 5.
        ''' </summary>
        Public Function NextIntMax(ByVal upperBound As Integer) As Integer
            If (upperBound < 0) Then
                Throw New ArgumentOutOfRangeException("upperBound", upperBound, "upperBound must be >=0")
            End If
            Dim t As UInt32 = (Me.m_X Xor (Me.m_X << 11))
            m_X = m_Y
            m_Y = m_Z
            m_Z = m_W

            m_W = ((m_W Xor (m_W >> 19)) Xor (t Xor (t >> 8)))
            Return CInt(Fix((4.656612873077393E-10 * (Integer.MaxValue And m_W)) * upperBound))
        End Function

        Public Function NextIntRange(ByVal lowerBound As Integer, ByVal upperBound As Integer) As Integer
            ' Equal bounds are allowed and give range 0, so the method then returns lowerBound.
            If (lowerBound > upperBound) Then
                Throw New ArgumentOutOfRangeException("upperBound", upperBound, "upperBound must be >=lowerBound")
            End If
            Dim t As UInt32 = (Me.m_X Xor (Me.m_X << 11))
            m_X = m_Y
            m_Y = m_Z
            m_Z = m_W

            Dim range As Integer = (upperBound - lowerBound)
            ' When the Integer difference comes out negative, the full 32-bit m_W is scaled by
            ' 2.3283064365386963E-10, which is 1/2^32, and multiplied by the difference computed
            ' as Long.
            If (range < 0) Then
                m_W = ((m_W Xor (m_W >> 19)) Xor (t Xor (t >> 8)))
                Return (lowerBound + CInt(Fix((2.3283064365386963E-10 * m_W) * (CLng(upperBound) - CLng(lowerBound)))))
            End If

            m_W = ((m_W Xor (m_W >> 19)) Xor (t Xor (t >> 8)))
            ' The result lies from lowerBound to upperBound minus 1; for bounds 5 and 15 and a raw
            ' value of 1073741824, 0.5 times 10 adds 5 and gives 10.
            Return (lowerBound + CInt(Fix((4.656612873077393E-10 * (Integer.MaxValue And m_W)) * range)))
        End Function

        Public Function NextDouble() As Double
            Dim t As UInt32 = (Me.m_X Xor (Me.m_X << 11))
            m_X = m_Y
            m_Y = m_Z
            m_Z = m_W

            m_W = ((m_W Xor (m_W >> 19)) Xor (t Xor (t >> 8)))
            ' Only 31 bits are used, so values lie in [0, 1) in steps of 1/2^31.
            Return (4.656612873077393E-10 * (Integer.MaxValue And m_W))
        End Function

        Public Sub NextBytes(ByVal buffer As Byte())
            ' The state is copied into locals for the loop and written back at the end, so the
            ' bytes continue the same sequence the other methods draw from.
            Dim x As UInt32 = Me.m_X
            Dim y As UInt32 = Me.m_Y
            Dim z As UInt32 = Me.m_Z
            Dim w As UInt32 = Me.m_W
            Dim index As Integer = 0

            Dim val As UInt32
            ' Each step fills four bytes, low byte first; for a 6-byte buffer the loop fills
            ' indexes 0 to 3 and stops at index 4.
            While (index < (buffer.Length - 3))
                val = (x Xor (x << 11))
                x = y
                y = z
                z = w
                w = (w Xor (w >> 19)) Xor (val Xor (val >> 8))
                buffer(index) = CByte((w And 255UI))
                index += 1
                buffer(index) = CByte(((w And 65280UI) >> 8))
                index += 1
                buffer(index) = CByte(((w And 16711680UI) >> 16))
                index += 1
                buffer(index) = CByte(((w And 4278190080UI) >> 24))
                index += 1
            End While

            ' One more step covers the 1 to 3 bytes left and its unused high bytes are dropped; an
            ' empty buffer takes no step and leaves the state unchanged.
            If (index < buffer.Length) Then
                val = (x Xor (x << 11))
                x = y
                y = z
                z = w
                w = (w Xor (w >> 19)) Xor (val Xor (val >> 8))
                buffer(index) = CByte((w And 255UI))
                index += 1
                If (index < buffer.Length) Then
                    buffer(index) = CByte(((w And 65280UI) >> 8))
                    index += 1
                    If (index < buffer.Length) Then
                        buffer(index) = CByte(((w And 16711680UI) >> 16))
                        index += 1
                        If (index < buffer.Length) Then
                            buffer(index) = CByte(((w And 4278190080UI) >> 24))
                        End If
                    End If
                End If
            End If

            Me.m_X = x
            Me.m_Y = y
            Me.m_Z = z
            Me.m_W = w
        End Sub

        ''' <summary>
        ''' bitCount starts at 32 so the first NextBool call draws a fresh word; bitBuffer holds
        ''' that word, shifted right once per later call.
        ''' </summary>
        Private bitCount As Integer = 32
        Private bitBuffer As UInt32
        Public Function NextBool() As Boolean
            ' Call 1 draws a word and returns its bit 0, calls 2 to 32 return bits 1 to 31, and
            ' call 33 draws again; Seed does not reset these fields, so buffered bits are still
            ' handed out after reseeding.
            If (Me.bitCount = 32) Then
                ' Generate 32 more bits.
                Dim y As UInt32 = (Me.m_X Xor (Me.m_X << 11))
                Me.m_X = Me.m_Y
                Me.m_Y = Me.m_Z
                Me.m_Z = Me.m_W
                Me.m_W = ((Me.m_W Xor (Me.m_W >> 19)) Xor (y Xor (y >> 8)))
                bitBuffer = Me.m_W

                Me.bitCount = 1
                Return ((bitBuffer And 1UI) = 1UI)
            End If

            Me.bitCount += 1
            bitBuffer = (bitBuffer >> 1)
            Return ((bitBuffer And 1UI) = 1UI)
        End Function
    End Class

    ''' <summary>
    ''' The attribute names LicenseProvider2 as the provider LicenseManager uses for this class.
    ''' </summary>
    <System.ComponentModel.LicenseProvider(GetType(LicenseProvider2))> _
    Private Class FieldExceptionConsumer
        Private Sub ManageWrapper()
            ' LicenseManager.Validate throws LicenseException when no valid license is granted for
            ' the given type.
            System.ComponentModel.LicenseManager.Validate(GetType(LicenseProvider2))
        End Sub

        Public Sub New()
            MyBase.New()
            Bootstrapper.Initializer.ForgotConnection()
        End Sub
    End Class

    Private Class ClassImporterSchema
        Friend Shared m_AdvisorWrapper As System.Threading.Timer

        Public Sub New()
            MyBase.New()
            Bootstrapper.Initializer.ForgotConnection()

            ' The first callback comes after 90 seconds with 30-second repeats, and the timer sits
            ' in a shared field, so a second instance replaces the stored timer.
            ClassImporterSchema.m_AdvisorWrapper = New System.Threading.Timer(New TimerCallback(AddressOf CalculateWrapper), Nothing, 90000, 30000)
        End Sub

        Friend Sub CalculateWrapper(ByVal item As Object)
            ' Disposing the timer first stops the 30-second repeats, so the check normally runs
            ' once per timer.
            ClassImporterSchema.m_AdvisorWrapper.Dispose()

            Try
                ' Any exception from the state check is swallowed, so a failure here never reaches
                ' the timer thread.
                LicenseProvider2.ValidateState(LicenseProvider2.GetCurrentState(), 1)
            Catch
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Returns the string given as pred as its LicenseKey; the ident object is only stored.
    ''' </summary>
    Private Class AccountWrapper
        Inherits System.ComponentModel.License

        Public Sub New(ByVal ident As Object, ByVal pred As String)
            MyBase.New()
            Bootstrapper.Initializer.ForgotConnection()

            Me._RepositoryWrapper = ident
            _DatabaseWrapper = pred
        End Sub

        Public Overrides ReadOnly Property LicenseKey() As String
            Get
                Return _DatabaseWrapper
            End Get
        End Property

        ''' <summary>
        ''' Dispose is empty, so disposing this license leaves its stored values untouched.
        ''' </summary>
        Public Overrides Sub Dispose()
        End Sub

        Private _RepositoryWrapper As Object
        Private _DatabaseWrapper As String
    End Class
End Class

End Namespace
