Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.Timers
Imports System.IO

Public Class AppLicense

    Const webSite = "www.quaberen.com"
    Const publicLicenseKey As String = "<RSAKeyValue><Modulus>voK4gtFytnL2rxhqBXVZ2Pga30F5i9O7L2y1BMcEvB13XAsSfS5DPFhYlKPR3WzuJXsJQr56ROKQcSw+5MhQlDsKMV8yDTuCnZW4RbDvhMZWg5A7TIXju74LVVkbHq4FDvUXpvBJKQTJN27JV4YtK06xZ+Zz/iUB7F/lsNH+nEE=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"

    Dim rsa As RSACryptoServiceProvider
    Dim cspParams As New CspParameters
    Dim md5 As MD5CryptoServiceProvider = New MD5CryptoServiceProvider

    Public WithEvents LicenseTimer As System.Timers.Timer = New System.Timers.Timer(1000)

    Public AppName As String
    Public SessionMinutesElapsed As Long
    Public License As Hashtable = New Hashtable

    Function CheckLicense(ByVal encryptedLicense As String, Optional ByVal startTimer As Boolean = True) As Boolean
        Dim valid As Boolean

        Try
            'verify string-based license
            If Not VerifySignedLicense(encryptedLicense) Then
                Throw New Exception("Invalid license.")
            End If
            'these exceptions are just extra, since the signature validation would fail if these values were changed in a license file

            'validate that the app name is in the license structure and matches the current app name
            If License("Product") <> AppName And License("Product") <> "All Products" Then
                Throw New Exception("This license is for the product: " & License("Product") & ", not this product: " & AppName)
            End If

            If startTimer Then
                'start timers
                If License.ContainsKey("Expire Date") Then
                    LicenseTimer.Enabled = True
                End If
                If License.ContainsKey("Session Minutes Allowed") Then
                    LicenseTimer.Enabled = True
                End If
            End If

            valid = True
        Catch ex As Exception
            RaiseEvent LicenseExpired("Invalid license.")
        End Try
        Return valid
    End Function

    Private Sub LicenseTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles LicenseTimer.Elapsed
        'check for expiration by minutes
        LicenseTimer.Interval = 60000
        If License.ContainsKey("Session Minutes Allowed") Then
            SessionMinutesElapsed += 1
            If SessionMinutesElapsed > License("Session Minutes Allowed") Then
                RaiseEvent LicenseExpired("This demo has run for " & License("Session Minutes Allowed") & " minutes and will now expire.")
            End If
        End If

        'check for expiration by date
        If License.ContainsKey("Expire Date") Then
            If Now() > CDate(License("Expire Date")) Then
                RaiseEvent LicenseExpired("The license has expired.  Visit " & webSite & " to learn more about buying the retail version of " & AppName)
            End If
        End If
    End Sub

    Public Function SignLicense(ByVal privateLicenseKey As String) As String
        Dim binFormatter As New BinaryFormatter

        'serialize the license hashtable into a byte array in preparation for signature generation
        Dim licenseMemStream As New MemoryStream
        binFormatter.Serialize(licenseMemStream, License)

        Const contentIndex As Integer = 0 ' in the licenseDataStruct, the byte-array index of the license contents
        Const signatureIndex As Integer = 1 'in the licenseDataStruct, the byte-array index of the signature of the license contents
        Dim licenseDataStruct As ArrayList = New ArrayList

        'stick the license bytes into the structure
        rsa.FromXmlString(privateLicenseKey)
        licenseDataStruct.Add(licenseMemStream.ToArray)

        'calculate and save the signature of the license bytestream
        licenseDataStruct.Add(rsa.SignData(licenseDataStruct(contentIndex), md5))

        'create a memory stream for the license packet, to save it into a base64 string
        licenseMemStream = New MemoryStream
        binFormatter.Serialize(licenseMemStream, licenseDataStruct)

        'convert binary to string
        Dim licenseBin As String = Convert.ToBase64String(licenseMemStream.ToArray)

        'insert carriage returns every 50 chars so the text will wrap in a text box
        Dim wrappedLicense As String = ""
        For i As Integer = 1 To licenseBin.Length Step 50
            wrappedLicense &= Mid(licenseBin, i, 50) & vbCrLf
        Next

        Return wrappedLicense
    End Function

    Public Function VerifySignedLicense(ByVal encryptedLicense As String) As Boolean
        Dim binFormatter As New BinaryFormatter
        Dim licenseMemStream As New MemoryStream
        Dim licenseBin() As Byte
        Dim licenseDataStruct As ArrayList = New ArrayList

        Try
            rsa.FromXmlString(publicLicenseKey)

            'strip out any carriage returns, blanks or dashes in case the user entered them in
            encryptedLicense = Replace(encryptedLicense, vbCrLf, "")
            encryptedLicense = Replace(encryptedLicense, " ", "")
            encryptedLicense = Replace(encryptedLicense, "-", "")

            'convert encrypted license from text string to binary array of bytes 
            licenseBin = Convert.FromBase64String(encryptedLicense)

            'convert license to bytestream format for deserialization
            licenseMemStream.Write(licenseBin, 0, licenseBin.Length)
            licenseMemStream.Position = 0

            'deserialize back into the license contents and signature structure
            licenseDataStruct = binFormatter.Deserialize(licenseMemStream)

            If rsa.VerifyData(licenseDataStruct(0), md5, licenseDataStruct(1)) Then
                'convert bytestream of license hash structure back to hashtable
                licenseMemStream = New MemoryStream
                licenseMemStream.Write(licenseDataStruct(0), 0, licenseDataStruct(0).length)

                'deserialze the license data structure back to hashtable.  the data is in plaintext, even though the signature has been found to be valid.
                licenseMemStream.Position = 0
                License.Clear()
                License = binFormatter.Deserialize(licenseMemStream)

                VerifySignedLicense = True
            End If
        Catch ex As Exception
        End Try
    End Function

    Public Sub New(ByVal valAppName As String)
        AppName = valAppName
        rsa = New RSACryptoServiceProvider(cspParams)
    End Sub

    Event LicenseExpired(ByVal why As String)

End Class
