Imports System.IO
Imports Register
Imports System.Security.Cryptography
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Timers
''' <summary>
''' Keeps license fields in the Hashtable f. It signs them with an RSA private key, or verifies them
''' against the embedded public key. After a successful check it runs a timer that raises
''' LicenseExpired once a session-minute limit or an expiry date is passed.
''' </summary>
Public Class AppLicense


    Const webSite = "www.vendor.example"
    'Create on a different computer for security, save to file, hardcode in this app.
    Const publicLicenseKey = "<RSAKeyValue><Modulus>voK4gtFytnL2rxhqBXVZ2Pga30F5i9O7L2y1BMcEvB13XAsSfS5DPFhYlKPR3WzuJXsJQr56ROKQcSw+5MhQlDsKMV8yDTuCnZW4RbDvhMZWg5A7TIXju74LVVkbHq4FDvUXpvBJKQTJN27JV4YtK06xZ+Zz/iUB7F/lsNH+nEE=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"
    Private rsa As RSACryptoServiceProvider
    Private cspParams As New CspParameters()
    ''' <summary>
    ''' The first tick comes after one second, and the handler then resets the interval to one
    ''' minute, so SessionMinutesElapsed counts minutes from that first tick.
    ''' </summary>
    Private WithEvents LicenseTimer As New System.Timers.Timer(1000)
    Dim md5 As New MD5CryptoServiceProvider()
    Public AppName As String
    Public SessionMinutesElapsed As Long
    ''' <summary>
    ''' Holds the license fields read by this class ("Product", "Expire Date", "Session Minutes
    ''' Allowed"). SignLicense signs its current contents, and VerifySignedLicense replaces it with
    ''' the verified copy.
    ''' </summary>
    Public f As New Hashtable()

    Public Event LicenseExpired(ByVal why As String)
    ''' <summary>
    ''' A failed verification or a product mismatch throws inside the Try, and the Catch turns that
    ''' into a LicenseExpired event; in that case the function falls through and returns the default
    ''' False.
    ''' </summary>
    Public Function CheckLicense(ByVal encryptedLicense As String, Optional ByVal startTimer As Boolean = True) As Boolean
        Try
            If Not VerifySignedLicense(encryptedLicense) Then Throw New Exception("Invalid license.")

            ' The license must name this AppName or "All Products"; for example, a license for
            ' "All Products" passes in any app.
            If f("Product") <> AppName And f("Product") <> "All Products" Then Throw New Exception("This license is for the product: " & f("Product") & ", not this product: " & AppName)
            If startTimer Then
                ' The timer is started only when the license carries a limit, so a license without
                ' either key is never timed.
                If f.ContainsKey("Expire Date") Then LicenseTimer.Enabled = True
                If f.ContainsKey("Session Minutes Allowed") Then LicenseTimer.Enabled = True
            End If
            Return True
        Catch ex As Exception
            RaiseEvent LicenseExpired("Invalid license.")
        End Try

    End Function
    Private Sub LicenseTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles LicenseTimer.Elapsed
        LicenseTimer.Interval = 60000 'one minute in milliseconds
        If f.ContainsKey("Session Minutes Allowed") Then
            SessionMinutesElapsed += 1
            ' The timer keeps running after this fires: with a limit of 30, the event is raised on
            ' the 31st tick and again on every later tick.
            If SessionMinutesElapsed > f("Session Minutes Allowed") Then
                RaiseEvent LicenseExpired("This demo has run for " & f("Session Minutes Allowed") & " minutes and will now expire.")
            End If
        End If

        If f.ContainsKey("Expire Date") Then
            ' CDate parses the stored text with the current culture's date rules.
            If Now > CDate(f("Expire Date")) Then
                RaiseEvent LicenseExpired("The license has expired.  Visit " & webSite & " to learn more about buying the retail version of " & AppName)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Serializes f, signs those bytes with the private key using an MD5 hash, and wraps the data
    ''' and signature together in an ArrayList. That list is serialized and Base64 encoded, and the
    ''' text is split into 50-character lines.
    ''' </summary>
    Public Function SignLicense(ByVal privateLicenseKey As String) As String
        Dim b As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim str As New IO.MemoryStream
        Dim bytes() As Byte
        Dim MimeContent As String
        Dim counter As Integer
        Dim SplitContent As String
        Dim DataToSerialized As New ArrayList() 'It is serialized during signing
        rsa.FromXmlString(privateLicenseKey)

        b.Serialize(str, f)
        DataToSerialized.Add(str.ToArray)
        ' The signature covers the exact serialized bytes of f, so verification checks those same
        ' bytes before turning them back into a Hashtable.
        DataToSerialized.Add(rsa.SignData(DataToSerialized(0), md5))
        str = New IO.MemoryStream()
        b.Serialize(str, DataToSerialized)

        bytes = str.ToArray


        MimeContent = Convert.ToBase64String(bytes)

        SplitContent = ""
        ' A 120-character Base64 string becomes lines of 50, 50 and 20 characters, each ending in
        ' a newline.
        For counter = 1 To MimeContent.Length Step 50
            SplitContent = SplitContent & Mid(MimeContent, counter, 50) & vbNewLine
        Next
        Return SplitContent
    End Function

    Function VerifySignedLicense(ByVal encryptedLicense As String) As Boolean
        Dim b As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim str As New IO.MemoryStream
        Dim bytes() As Byte
        'When you serialize a big array it makes a "Serialized stream version" but when deserializing specify the arraylist.
        Dim DeserializeData As New ArrayList()

        Try
            rsa.FromXmlString(publicLicenseKey)
            ' Removing newlines, spaces and dashes lets a license pasted with line breaks or
            ' separators still decode, since none of these are Base64 characters.
            encryptedLicense = Replace(encryptedLicense, vbNewLine, "")
            encryptedLicense = Replace(encryptedLicense, " ", "")
            encryptedLicense = Replace(encryptedLicense, "-", "")
            bytes = Convert.FromBase64String(encryptedLicense)
            str.Write(bytes, 0, bytes.Length)
            str.Position = 0
            DeserializeData = CType(b.Deserialize(str), ArrayList)
            ' f is replaced only when the signature matches the public key. Bad Base64, wrong
            ' types or a failed check all leave f unchanged and return False.
            If rsa.VerifyData(DeserializeData(0), md5, DeserializeData(1)) Then
                str = New IO.MemoryStream()
                str.Write(DeserializeData(0), 0, DeserializeData(0).length)
                str.Position = 0
                f.Clear()
                f = CType(b.Deserialize(str), Hashtable)
                Return True
            End If
        Catch ex As Exception
        End Try

    End Function

    Sub New(ByVal valAppName As String)
        AppName = valAppName
        ' One provider serves both signing and verifying, and each call loads its own key into it
        ' with FromXmlString.
        rsa = New RSACryptoServiceProvider(cspParams)
    End Sub


End Class
