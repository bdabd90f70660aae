Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
Imports System.Text

Namespace Interop

''' <summary>
''' Encodes the values that the check keeps in the registry, where the user can read them: the
''' UTF-8 bytes XORed with a key stream of XorShiftRandom from one fixed seed, as Base64.
''' </summary>
Friend NotInheritable Class StringCodec
    Private Const KeySeed As Integer = 1259

    Private Shared Function Scramble(ByVal data As Byte()) As Byte()
        Dim keyStream(data.Length - 1) As Byte
        Dim generator As New Core.LicenseProvider2.XorShiftRandom(KeySeed)
        generator.NextBytes(keyStream)
        For index As Integer = 0 To data.Length - 1
            data(index) = data(index) Xor keyStream(index)
        Next
        Return data
    End Function

    Friend Shared Function EncodeString(ByVal text As String) As String
        Return Convert.ToBase64String(Scramble(Encoding.UTF8.GetBytes(text)))
    End Function

    ''' <summary>
    ''' Throws FormatException for text that is not Base64.
    ''' </summary>
    Friend Shared Function DecodeString(ByVal stored As String) As String
        Return Encoding.UTF8.GetString(Scramble(DirectCast(Core.LicenseProvider2.FlushConnection(stored), Byte())))
    End Function

    ''' <summary>
    ''' A value not stored yet stays Nothing.
    ''' </summary>
    Friend Shared Function DecodeValue(ByVal stored As String) As Object
        If stored Is Nothing Then
            Return Nothing
        End If
        Return DecodeString(stored)
    End Function

    Friend Shared Function EncodeDate(ByVal value As DateTime) As String
        Return EncodeString(value.ToBinary().ToString(Globalization.CultureInfo.InvariantCulture))
    End Function

    Friend Shared Function DecodeDate(ByVal stored As String) As DateTime
        Return DateTime.FromBinary(Long.Parse(DecodeString(stored), Globalization.CultureInfo.InvariantCulture))
    End Function

    ''' <summary>
    ''' Verifies licences with the program's RSA public key. The private half is not kept in this
    ''' project, so no licence can be made here.
    ''' </summary>
    Friend Class LicenseCrypto
        Private Const PublicKey As String = "<RSAKeyValue><Modulus>vhn+3znzUOUwjd934ASD1S+kt763fnRQ/fCnJralmmwwcgM/Lqf86ztLJ+JpLJU3uDZG1s/PB5gQfDzwayoSZcfiOQ9/b+gumMMkA1dfy/XkIIA0t0BAhtFSEX4J8FX0mLTt22oVMv9kPGJf47Ja2DjiGLzhg6p/NRtWZv0/DbE=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"
        Private Const SignatureLength As Integer = 128

        Private Shared ReadOnly instance As New LicenseCrypto()
        Private ReadOnly verifier As New RSACryptoServiceProvider()

        Private Sub New()
            verifier.FromXmlString(PublicKey)
        End Sub

        Friend Shared Function GetInstance() As LicenseCrypto
            Return instance
        End Function

        ''' <summary>
        ''' A licence is a 128-byte RSA SHA-1 signature of the rest, then UTF-8 text with one
        ''' name=value a line. Returns the pairs when the signature verifies, else Nothing.
        ''' </summary>
        Friend Function ReadLicense(ByVal data As Byte()) As Hashtable
            If data Is Nothing OrElse data.Length <= SignatureLength Then
                Return Nothing
            End If
            Dim signature(SignatureLength - 1) As Byte
            Dim text(data.Length - SignatureLength - 1) As Byte
            Array.Copy(data, signature, SignatureLength)
            Array.Copy(data, SignatureLength, text, 0, text.Length)
            If Not verifier.VerifyData(text, "SHA1", signature) Then
                Return Nothing
            End If

            Dim values As New Hashtable()
            For Each line As String In Encoding.UTF8.GetString(text).Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                Dim separator As Integer = line.IndexOf("="c)
                If separator > 0 Then
                    values(line.Substring(0, separator)) = line.Substring(separator + 1)
                End If
            Next
            Return values
        End Function

        ''' <summary>
        ''' Each switch adds one fact of this machine; the facts are hashed to upper-case hex.
        ''' </summary>
        Friend Shared Function GetHardwareId(ByVal processor As Boolean, ByVal machineName As Boolean, ByVal operatingSystem As Boolean, ByVal networkAdapters As Boolean) As String
            Dim facts As New StringBuilder()
            If processor Then
                facts.Append("cpu=").Append(Environment.GetEnvironmentVariable("PROCESSOR_IDENTIFIER")).Append(Environment.ProcessorCount).Append(";")
            End If
            If machineName Then
                facts.Append("name=").Append(Environment.MachineName).Append(";")
            End If
            If operatingSystem Then
                facts.Append("os=").Append(Environment.OSVersion.VersionString).Append(";")
            End If
            If networkAdapters Then
                facts.Append("net=")
                For Each adapter As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                    facts.Append(adapter.GetPhysicalAddress().ToString())
                Next
                facts.Append(";")
            End If
            Using hash As SHA1 = SHA1.Create()
                Return BitConverter.ToString(hash.ComputeHash(Encoding.UTF8.GetBytes(facts.ToString()))).Replace("-", "")
            End Using
        End Function
    End Class
End Class

End Namespace
