Imports System.Globalization
Imports Microsoft.Win32

''' <summary>
''' General helpers shared by the other modules: registry, numbers, strings, colours and lists.
''' </summary>
Module Common

    Public CultureUS As New CultureInfo("en-US")

    Public Enum RegKeyToHashTableMode
        RegRead
        RegSave
    End Enum

    ''' <summary>
    ''' One registry value as text, or the default when the key or the value is missing.
    ''' </summary>
    Public Function RegQuickRead(ByVal hive As RegistryHive, ByVal key As String, ByVal valueName As String, ByVal [default] As String) As String
        Using k = RegistryKey.OpenBaseKey(hive, RegistryView.Default).OpenSubKey(key)
            If k Is Nothing Then Return [default]
            Return CStr(k.GetValue(valueName, [default]))
        End Using
    End Function

    ''' <summary>
    ''' RegRead copies every value of the key into the table (nothing when the key is missing).
    ''' RegSave writes every entry of the table as a value of the key, creating the key.
    ''' </summary>
    Public Sub RegKeyToHashTable(ByVal table As Hashtable, ByVal hive As RegistryHive, ByVal key As String, ByVal mode As RegKeyToHashTableMode)
        Dim baseKey = RegistryKey.OpenBaseKey(hive, RegistryView.Default)
        If mode = RegKeyToHashTableMode.RegRead Then
            Using k = baseKey.OpenSubKey(key)
                If k Is Nothing Then Return
                For Each valueName In k.GetValueNames
                    table(valueName) = k.GetValue(valueName)
                Next
            End Using
        Else
            Using k = baseKey.CreateSubKey(key)
                For Each entry As DictionaryEntry In table
                    k.SetValue(CStr(entry.Key), entry.Value)
                Next
            End Using
        End If
    End Sub

    ''' <summary>
    ''' The low byteCount bytes of number, most significant first when bigEndian.
    ''' </summary>
    Public Function EncodeNumber(ByVal number As Long, ByVal byteCount As Integer, ByVal bigEndian As Boolean) As Byte()
        Dim bytes(byteCount - 1) As Byte
        For i = 0 To byteCount - 1
            bytes(i) = CByte((number >> (8 * i)) And &HFF)
        Next
        If bigEndian Then Array.Reverse(bytes)
        Return bytes
    End Function

    Public Function ReverseString(ByVal s As String) As String
        Dim chars = s.ToCharArray
        Array.Reverse(chars)
        Return New String(chars)
    End Function

    ''' <summary>
    ''' Red is the low byte, then green, then blue.
    ''' </summary>
    Public Function ColorToBGR(ByVal c As Color) As Integer
        Return c.R Or (CInt(c.G) << 8) Or (CInt(c.B) << 16)
    End Function

    Public Function ColorToBGR(ByVal colorName As String) As Integer
        Return ColorToBGR(Color.FromName(colorName))
    End Function

    Public Function BGRToColor(ByVal bgr As Integer) As Color
        Return Color.FromArgb(bgr And &HFF, (bgr >> 8) And &HFF, (bgr >> 16) And &HFF)
    End Function

    Public Function CloneDictionary(Of TKey, TValue)(ByVal dic As Dictionary(Of TKey, TValue)) As Dictionary(Of TKey, TValue)
        Return New Dictionary(Of TKey, TValue)(dic)
    End Function

    ''' <summary>
    ''' Each item in quotes, joined by the separator: 'a','b'.
    ''' </summary>
    Public Function ListToString(ByVal list As IEnumerable(Of String), ByVal quote As String, ByVal separator As String) As String
        Return String.Join(separator, list.Select(Function(s) quote & s & quote))
    End Function

    ''' <summary>
    ''' The first count bytes as hex digits (-1 for all of them), spaced or not.
    ''' </summary>
    Public Function GetHexString(ByVal bytes() As Byte, ByVal count As Integer, ByVal spaced As Boolean) As String
        If count = -1 Then count = bytes.Length
        Return String.Join(If(spaced, " ", ""), bytes.Take(count).Select(Function(b) b.ToString("X2")))
    End Function

End Module
