Imports System.Security.Cryptography
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml
Imports System.Xml.Serialization
Imports Microsoft.Win32

' Tests of the helpers that need no database and no Windows DLL.
Public Class PlainTests

    ''' <summary>
    ''' Xunit builds a new instance for each test, so every test gets its own empty temp directory.
    ''' </summary>
    Private ReadOnly Temp As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "renvolin-" & Guid.NewGuid.ToString("N"))).FullName

    ''' <summary>
    ''' Captures the reason raised through LicenseExpired, so a test can assert both the refusal and
    ''' its message.
    ''' </summary>
    Private Function Refusal(license As String) As String
        Dim lic As New AppLicense("RenvoLin")
        Dim why As String = Nothing
        AddHandler lic.LicenseExpired, Sub(w) why = w
        Assert.False(lic.CheckLicense(license, False))
        Return why
    End Function

    <Fact>
    Public Sub LicenseCheckRefusesGarbageAndForeignSignatures()
        Assert.Equal("Invalid license.", Refusal("not a licence"))
        Dim other As New AppLicense("RenvoLin")
        other.f("Product") = "All Products"
        ' A license signed with a fresh random key fails to verify and is reported the same way as
        ' unreadable text.
        Assert.Equal("Invalid license.", Refusal(other.SignLicense(New RSACryptoServiceProvider(1024).ToXmlString(True))))
    End Sub

    <Fact>
    Public Sub SignLicenseWritesVerifiableBase64Lines()
        Dim key As New RSACryptoServiceProvider(1024)
        Dim lic As New AppLicense("RenvoLin")
        lic.f("Product") = "RenvoLin"
        Dim signed = lic.SignLicense(key.ToXmlString(True))
        ' The signed license is base64 text split into 50-character lines, and only the last line
        ' may be shorter.
        Dim lines = signed.Split({vbNewLine}, StringSplitOptions.RemoveEmptyEntries)
        Assert.All(lines.Take(lines.Length - 1), Sub(l) Assert.Equal(50, l.Length))
        ' Joined and decoded, the text holds a serialized ArrayList: item 0 is the serialized
        ' field table and item 1 its signature. The signature checks against the public key with
        ' MD5.
        Dim parts = CType(New BinaryFormatter().Deserialize(New MemoryStream(Convert.FromBase64String(String.Concat(lines)))), ArrayList)
        Dim pub As New RSACryptoServiceProvider
        pub.FromXmlString(key.ToXmlString(False))
        Assert.True(pub.VerifyData(CType(parts(0), Byte()), New MD5CryptoServiceProvider, CType(parts(1), Byte())))
        Dim fields = CType(New BinaryFormatter().Deserialize(New MemoryStream(CType(parts(0), Byte()))), Hashtable)
        Assert.Equal("RenvoLin", fields("Product"))
    End Sub

    <Fact>
    Public Sub SettingsDicStoresDefaultsAndReadsThemBack()
        Dim s As New SettingsDic("s.xml", Temp)
        ' The first read of a missing key stores the default, so a later default of "2" is ignored
        ' and the stored "1" comes back.
        Assert.Equal("1", s("a", "1"))
        Assert.Equal("1", s("a", "2"))
        s.Save()
        Dim r As New SettingsDic("s.xml", Temp)
        Assert.Equal("1", r("a"))
    End Sub

    ' A form with a TextBox, a CheckBox and a NumericUpDown tagged "save", and an untagged TextBox.
    Private Function SettingsForm() As Form
        Dim f As New Form
        f.Controls.AddRange({New TextBox With {.Name = "t", .Tag = "save"}, New CheckBox With {.Name = "c", .Tag = "save"},
                             New NumericUpDown With {.Name = "n", .Tag = "save", .Maximum = 9999}, New TextBox With {.Name = "skip"}})
        Return f
    End Function

    <Fact>
    Public Sub AppSettingsRoundTripThroughTheRegistry()
        Dim app = "Tests" & Guid.NewGuid.ToString("N")
        Dim s As New AppSettings(app, "RenvoLin Tests", RegistryHive.CurrentUser)
        ' A missing key returns the default, 5, and with True also stores it, so it survives Save.
        Assert.Equal(5, s("count", 5, True))
        s.localAppSettings("names") = New List(Of String) From {"a", "b"}
        s.localAppSettings("host") = "here"
        s.Save()

        Dim r As New AppSettings(app, "RenvoLin Tests", RegistryHive.CurrentUser)
        r.Read()
        Assert.Equal(5, CInt(r("count")))
        Assert.Equal({"a", "b"}, CType(r("names"), List(Of String)))
        Dim only As New AppSettings(app, "RenvoLin Tests", RegistryHive.CurrentUser)
        ' ReadSpecific loads only the listed keys, so "host" is absent here although it was saved.
        only.ReadSpecific(New List(Of String) From {"names"})
        Assert.False(only.HasSetting("host"))
        Assert.Equal({"a", "b"}, CType(only("names"), List(Of String)))

        Dim form = SettingsForm(), loaded = SettingsForm()
        form.Controls("t").Text = "orchard-db"
        CType(form.Controls("c"), CheckBox).Checked = True
        CType(form.Controls("n"), NumericUpDown).Value = 1444
        form.Controls("skip").Text = "not saved"
        s.SaveLoadFormSettings(form.Controls)
        Dim l As New AppSettings(app, "RenvoLin Tests", RegistryHive.CurrentUser)
        l.Read()
        l.SaveLoadFormSettings(loaded.Controls, "load")
        Assert.Equal("orchard-db", loaded.Controls("t").Text)
        Assert.True(CType(loaded.Controls("c"), CheckBox).Checked)
        Assert.Equal(1444D, CType(loaded.Controls("n"), NumericUpDown).Value)
        Assert.Equal("", loaded.Controls("skip").Text)
        Assert.False(l.HasSetting("skip"))
    End Sub

    <Fact>
    Public Sub LogMaintainerWritesAndPrunesLogs()
        Dim logs = Path.Combine(Temp, "Logs")
        Dim m As New LogMaintainerClass With {.LogsPath = logs, .MaintainDays = 2}
        m.Log("first")
        m.Log("second", "named")
        m.Flush()
        ' A line without a file name goes to a file named after today's date, yyyy-MM-dd.log.
        Assert.Equal("first", File.ReadAllText(Path.Combine(logs, Now.ToString("yyyy-MM-dd") & ".log")).TrimEnd)
        Assert.Contains("second", File.ReadAllText(Path.Combine(logs, "named.log")))

        ' Creates two old log files backdated one and two days. With MaintainDays set to 2, the
        ' worker is expected to delete both.
        For i = 1 To 2
            Dim old = Path.Combine(logs, "old" & i & ".log")
            File.WriteAllText(old, "")
            File.SetLastWriteTime(old, Now.AddDays(-i))
        Next
        m.StartWorker()
        m.Log("late", "named")
        ' Waits for the worker to prune and to flush "late" before it is stopped.
        Threading.Thread.Sleep(2500)
        m.StopWorker()
        Assert.Equal({"named.log", Now.ToString("yyyy-MM-dd") & ".log"}.OrderBy(Function(f) f),
                     Directory.GetFiles(logs).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Contains("late", File.ReadAllText(Path.Combine(logs, "named.log")))

        ' Lines logged from several threads to new files while flushes run are all written.
        Dim busy As New LogMaintainerClass With {.LogsPath = Path.Combine(Temp, "busy")}
        ' Each of the 4000 lines goes to its own new file, and flushes run meanwhile on other
        ' threads. The total line count then shows that none were lost.
        Threading.Tasks.Parallel.For(0, 4000, Sub(i)
                                                  busy.Log("line", "f" & i)
                                                  If i Mod 100 = 0 Then busy.Flush()
                                              End Sub)
        busy.Flush()
        Assert.Equal(4000, Directory.GetFiles(busy.LogsPath).Sum(Function(f) File.ReadAllLines(f).Length))
    End Sub

    <Fact>
    Public Sub LogMaintainerRefusesUnsafePathsAndZip()
        ' The temp directory itself and a path with a ".." segment are refused when the worker
        ' starts. Zip mode is not supported.
        Assert.Throws(Of Exception)(Sub() Call New LogMaintainerClass With {.LogsPath = Temp}.StartWorker())
        Assert.Throws(Of Exception)(Sub() Call New LogMaintainerClass With {.LogsPath = Path.Combine(Temp, "logs", "..", "x")}.StartWorker())
        Assert.Throws(Of NotSupportedException)(Sub() Call New LogMaintainerClass With {.LogsPath = Path.Combine(Temp, "logs"), .MaintenanceMode = LogMaintainerClass.MaintenanceModes.Zip}.StartWorker())
    End Sub

    Private Function SortColumn(order As SortOrder, ParamArray cells() As String) As String()
        ' Each item's sub-item 1 holds the cell, so the comparer is set to column 1.
        Dim items As New ArrayList(cells.Select(Function(c) New ListViewItem({"row", c})).ToList)
        items.Sort(New ListViewComparer(1, order))
        Return items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text).ToArray
    End Function

    <Fact>
    Public Sub ListViewComparerSortsNumbersDatesAndText()
        ' Numbers sort by value, so 10 comes after 9 and not before 2 as it would by text.
        Assert.Equal({"2", "9", "10"}, SortColumn(SortOrder.Ascending, "10", "2", "9"))
        Assert.Equal({"10", "9", "2"}, SortColumn(SortOrder.Descending, "10", "2", "9"))
        Assert.Equal({"2024-02-01", "2024-10-01"}, SortColumn(SortOrder.Ascending, "2024-10-01", "2024-02-01"))
        Assert.Equal({"2024-10-01", "2024-02-01"}, SortColumn(SortOrder.Descending, "2024-02-01", "2024-10-01"))
        Assert.Equal({"apple", "pear"}, SortColumn(SortOrder.Ascending, "pear", "apple"))
        Assert.Equal({"pear", "apple"}, SortColumn(SortOrder.Descending, "apple", "pear"))
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Try
            ' Under en-US, "1,500" parses as 1500, so it sorts after 20. The Finally restores the
            ' thread's culture.
            Assert.Equal({"20", "1,500"}, SortColumn(SortOrder.Ascending, "1,500", "20"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub FindListViewItemsByPattern()
        Dim lv As New ListView
        lv.Items.Add(New ListViewItem({"Door 1", "North"}) With {.Tag = "R1"})
        lv.Items.Add(New ListViewItem({"Door 2", "South"}) With {.Tag = "R2"})
        ' The second argument is the start row and the third the column. Patterns use the Like
        ' operator, and -1 means no match, as when a search starting at row 1 skips North in row
        ' 0.
        Assert.Equal(1, FindListViewSubItemLike(lv, 0, 0, "* 2"))
        Assert.Equal(0, FindListViewSubItemLike(lv, 0, 1, "N*"))
        Assert.Equal(-1, FindListViewSubItemLike(lv, 1, 1, "N*"))
        ' Tags are matched by the same Like patterns, so R[2-3] finds R2.
        Assert.Equal(1, FindListViewTagLike(lv, 0, "R[2-3]"))
        Assert.Equal(-1, FindListViewTagLike(lv, 0, "X*"))
    End Sub

    <Fact>
    Public Sub StringCiphersRoundTrip()
        ' Letters shift by 13 while punctuation stays, so applying it twice restores the text.
        Assert.Equal("Uryyb, Jbeyq!", Rot13("Hello, World!"))
        Assert.Equal("Hello, World!", Rot13(Rot13("Hello, World!")))
        ' The same key both encrypts and decrypts.
        Dim secret = encryptDecrypt("plain text", "key")
        Assert.NotEqual("plain text", secret)
        Assert.Equal("plain text", encryptDecrypt(secret, "key"))
        ' A pass shorter than the text still round-trips. Nothing in gives an empty string out.
        Assert.Equal("a longer text than the pass", XorString(XorString("a longer text than the pass", "pw"), "pw"))
        Assert.Equal("", XorString(Nothing))
    End Sub

    <Fact>
    Public Sub XmlHelpersConvertTablesAndDocuments()
        ' Output is indented by four spaces. Text that is not XML comes back unchanged.
        Assert.EndsWith("<a>" & vbLf & "    <b>1</b>" & vbLf & "</a>", FormatXml("<a><b>1</b></a>").Replace(vbCr, ""))
        Assert.Equal("not xml", FormatXml("not xml"))
        Dim file = Path.Combine(Temp, "ht.xml")
        HashTableToXml(New Hashtable From {{"Server", "db1"}, {"Port", "1433"}}, file)
        Dim ht = XmlToHashTable(file)
        Assert.Equal("db1", ht("Server"))
        Assert.Equal("1433", ht("Port"))
        Using fs = IO.File.OpenRead(file)
            Assert.Equal("db1", XmlToHashTableStream(fs)("Server"))
        End Using
        Dim doc = DictionaryToXmlDocument(New Dictionary(Of String, String) From {{"k", "v"}})
        ' Each key becomes an element name under a Dictionary root.
        Assert.Equal("<Dictionary><k>v</k></Dictionary>", doc.OuterXml)
        Assert.True(ElementExists(doc.DocumentElement("k")))
        Assert.False(ElementExists(doc.DocumentElement("missing")))
    End Sub

    ''' <summary>
    ''' Public fields and the Serializable attribute let both the binary and the XML pickle helpers
    ''' handle the class.
    ''' </summary>
    <Serializable>
    Public Class Person
        Public Name As String
        Public Age As Integer
    End Class

    <Fact>
    Public Sub PicklerRoundTrips()
        Dim dic As New Dictionary(Of String, String) From {{"a", "1"}, {"b", "two"}}
        Dim file = Path.Combine(Temp, "dic.xml")
        DictionaryToXml(dic, file)
        Assert.Equal(dic, XmlToDictionary(file))
        Assert.Equal(dic, XmlStringToDictionary(DictionaryToXmlString(dic)))

        Dim pickle = Path.Combine(Temp, "p.bin")
        PickleToFile(New List(Of Integer) From {1, 2}, pickle)
        Assert.Equal({1, 2}, CType(PickleFromFile(pickle), List(Of Integer)))
        PickleToFile(New Version(1, 2), pickle)
        ' A pickled Version does not read back: the error message starts with "Pickle error.". A
        ' missing file returns the default instead.
        Assert.StartsWith("Pickle error.", Assert.Throws(Of Exception)(Function() PickleFromFile(pickle)).Message)
        Assert.Equal("none", PickleFromFile(Path.Combine(Temp, "missing"), "none"))

        Dim xml = Path.Combine(Temp, "p.xml")
        PickleToXml(New Person With {.Name = "Ann", .Age = 40}, GetType(Person), xml)
        Assert.Equal("Ann", CType(PickleFromXml(xml, GetType(Person)), Person).Name)
        Assert.Equal("none", PickleFromXml(Path.Combine(Temp, "missing"), GetType(Person), "none"))
        Assert.Equal(40, DeSerializeClass(Of Person)(SerializeClass(Of Person)(New Person With {.Name = "Bo", .Age = 40})).Age)
    End Sub

    <Fact>
    Public Sub SerializableDictionaryThroughXmlSerializer()
        Dim dic As New SerializableDictionary(Of String, Integer) From {{"one", 1}, {"two", 2}}
        Dim ser As New XmlSerializer(GetType(SerializableDictionary(Of String, Integer)))
        Dim sw As New StringWriter
        ser.Serialize(sw, dic)
        Dim back = CType(ser.Deserialize(New StringReader(sw.ToString)), SerializableDictionary(Of String, Integer))
        Assert.Equal(dic, back)
    End Sub

    <Fact>
    Public Sub RecursiveFileListFindsNestedFiles()
        Dim nested = Directory.CreateDirectory(Path.Combine(Temp, "tree", "sub")).FullName
        File.WriteAllText(Path.Combine(Temp, "tree", "a.txt"), "")
        File.WriteAllText(Path.Combine(nested, "b.txt"), "")
        File.WriteAllText(Path.Combine(nested, "c.log"), "")
        ' A pattern finds .txt files in the root and in the nested directory. Without a pattern
        ' all three files are listed.
        Dim found = New RecursiveFileList(Path.Combine(Temp, "tree"), "*.txt").ReturnFiles
        Assert.Equal({"a.txt", "b.txt"}, found.Cast(Of String).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Equal(3, New RecursiveFileList(Path.Combine(Temp, "tree")).ReturnFiles.Count)
    End Sub

    <Fact>
    Public Sub MergeAnsi378TemplatesJoinsViews()
        ' Both templates share a 26-byte header followed by one view each: 4 bytes in a, 8 in b.
        Dim a(29) As Byte, b(33) As Byte
        For i = 26 To 29 : a(i) = CByte(i) : Next
        For i = 26 To 33 : b(i) = CByte(100 + i) : Next
        Dim merged = MergeAnsi378Templates({a, b})
        ' Merged length is 26 + 4 + 8 = 38, written big-endian in bytes 8 and 9 as 0 and 38. Byte
        ' 24 counts 2 views.
        Assert.Equal(26 + 4 + 8, merged.Length)
        Assert.Equal({CByte(0), CByte(38)}, merged.Skip(8).Take(2))
        Assert.Equal(2, merged(24))
        ' b's view starts at offset 30, right after a's 4 bytes, so b(26) = 126 appears there. Its
        ' second byte is set to 1 << 4 instead of copied, and its last byte, b(33) = 133, ends the
        ' array at 37.
        Assert.Equal(CByte(126), merged(30))
        Assert.Equal(CByte(1 << 4), merged(31))
        Assert.Equal(CByte(133), merged(37))
    End Sub

    <Fact>
    Public Sub ValueHelpersFallBackSafely()
        Assert.Equal("", SafeNull(DBNull.Value))
        Assert.Equal("5", SafeNull(5))
        Assert.Equal(Guid.Empty, SafeGuid("not a guid"))
        Assert.Equal(0, SafeInt("12abc"))
        Assert.Equal(-12, SafeInt("-12"))
        ' A value too large for Long falls back to 0, and so does text that is not a number.
        Assert.Equal(0, SafeLong("99999999999999999999"))
        Assert.Equal(1.5, SafeDouble("1.5"))
        Assert.Equal(0.0, SafeDouble("x"))
        ' Nothing, or a date that does not parse with the given format, gives the same fixed
        ' far-future default.
        Assert.Equal(#2035-12-31 23:59:59#, SafeDate(Nothing))
        Assert.Equal(#2024-03-01#, SafeNullDate("01/03/24", "dd/MM/yy"))
        Assert.Equal(#2035-12-31 23:59:59#, SafeNullDate("31/31/24", "dd/MM/yy"))
        Assert.True(IsNumericNoEx("1.2.3"))
        Assert.True(IsNumericNoEx("TRUE"))
        Assert.False(IsNumericNoEx("1 2"))
        Assert.False(IsNumericNoEx(""))
        ' The key and value are split at " - ". Text without the separator gives a Nothing key.
        Dim kv = GetKeyValueFromString("12 - Door")
        Assert.Equal("12", kv.Key)
        Assert.Equal("Door", kv.Value)
        Assert.Null(GetKeyValueFromString("no separator").Key)
        Assert.Equal("it''s", EscapeSQL("it's"))
        Assert.Null(EscapeSQL(Nothing))
        Assert.Equal("nvarchar", GetSqlDataType(200))
        Assert.Equal("", GetSqlDataType(999))
        ' Loading twice must not fail on keys it already added.
        LoadDbTypeMap()
        LoadDbTypeMap()
        ' A nullable Integer maps to the same DbType as Integer.
        Assert.Equal(DbType.Int32, DbTypeMap(GetType(Integer?)))
        Assert.EndsWith("Z", NowIso())
        ' The timestamp is UTC, marked with Z, and within five seconds of the clock.
        Assert.True(Math.Abs((Date.Parse(NowIso()).ToUniversalTime - Date.UtcNow).TotalSeconds) < 5)
    End Sub

    <Fact>
    Public Sub ConnectionStringsNameServerCatalogAndLogin()
        ' An empty server gives (local) with the multimax catalog and integrated security.
        Dim integrated As New SqlClient.SqlConnectionStringBuilder(GetCnString(""))
        Assert.Equal("(local)", integrated.DataSource)
        Assert.Equal("multimax", integrated.InitialCatalog)
        Assert.True(integrated.IntegratedSecurity)
        Dim sql As New SqlClient.SqlConnectionStringBuilder(GetCnString("host,1", "multimaxImport", False, True, "u", "p", 30))
        Assert.Equal({"host,1", "multimaxImport", "u", "p"}, {sql.DataSource, sql.InitialCatalog, sql.UserID, sql.Password})
        Assert.Equal(30, sql.ConnectTimeout)
        ' The eighth argument replaces the given user with a fixed login name.
        Assert.Equal("SQLSMSUser", New SqlClient.SqlConnectionStringBuilder(GetCnString("h", , , , "u", "p", , True)).UserID)
        ' An empty user selects SSPI; otherwise UID and PWD are written.
        Assert.Contains("Integrated Security=SSPI;Initial Catalog=db;Data Source=srv", GetSQLConnectionString("srv", "", "", False, "db"))
        Assert.Contains("UID=u;PWD=p;Initial Catalog=db", GetSQLConnectionString("srv", "u", "p", False, "db"))
        Assert.Contains("Data Source=c:\a.mdb;", GetJetConnectionString("c:\a.mdb", "c:\s.mdw", "u", "p"))
    End Sub

    ''' <summary>
    ''' The bits of a track read forward: each character as 4 data bits, least significant first,
    ''' then a parity bit, after pad zero bits; reversed for a card swiped backwards.
    ''' </summary>
    Private Function Stripe(track As String, pad As Integer, Optional reverse As Boolean = False) As Byte()
        ' Each character is reduced to its value minus 48 as 4 bits, reversed to least significant
        ' first, and followed by a 1. For example '1' gives 1000 then 1, and ';' (11) gives 1101
        ' then 1.
        Dim bits = New String("0"c, pad) & String.Concat(track.Select(Function(c) StrReverse(Convert.ToString(Asc(c) - 48, 2).PadLeft(4, "0"c)) & "1"))
        ' Pads to whole bytes plus one spare zero byte. Fourteen characters make 70 bits, rounded
        ' to 72 and padded to 80, which is 10 bytes.
        bits = bits.PadRight(CInt(Math.Ceiling(bits.Length / 8)) * 8 + 8, "0"c)
        If reverse Then bits = StrReverse(bits)
        Return Enumerable.Range(0, bits.Length \ 8).Select(Function(i) Convert.ToByte(bits.Substring(i * 8, 8), 2)).ToArray
    End Function

    <Fact>
    Public Sub MagstripeDecodesForwardAndReverseReads()
        ' Decoding by fields drops the zero runs, leaving 123 and 4567, while MagstripeDecode
        ' returns every digit between the start and end sentinels.
        Assert.Equal({"123", "4567"}, MagstripeDecodeFields(Stripe(";000123004567?", 0)))
        Assert.Equal("000123004567", MagstripeDecode(Stripe(";000123004567?", 2)))
        ' Leading zero bits of 2, 3 or 4, and a reversed read, all decode to the same digits.
        Assert.Equal("000123004567", MagstripeDecode(Stripe(";000123004567?", 4)))
        Assert.Equal("000123004567", MagstripeDecode(Stripe(";000123004567?", 3, True)))
        ' Two zero bytes hold no track, yet give two "0" fields.
        Assert.Equal({"0", "0"}, MagstripeDecodeFields({CByte(0), CByte(0)}))
    End Sub

    <Fact>
    Public Sub CardStatusFollowsItsPrecedence()
        Dim past = Now.AddDays(-1), future = Now.AddDays(1)
        ' Each case changes the flags or the dates so that the next status in the order shown
        ' becomes the result.
        Assert.Equal(ResponseMnemonics.Stop, GetCardStatus(True, False, True, True, past, future))
        Assert.Equal(ResponseMnemonics.Card_Lost, GetCardStatus(False, True, False, True, past, future))
        Assert.Equal(ResponseMnemonics.Card_Expired, GetCardStatus(False, False, True, True, past, past))
        Assert.Equal(ResponseMnemonics.Pending, GetCardStatus(False, False, False, False, future, future))
        Assert.Equal(ResponseMnemonics.Inactive, GetCardStatus(True, False, False, False, future, past))
        Assert.Equal(ResponseMnemonics.Active, GetCardStatus(False, False, True, True, future, past))
    End Sub

    <Fact>
    Public Sub FieldRulesTranslateDaysTrimAndColour()
        ' Day 0 is Monday and 6 is Sunday. Any number outside that range maps to -1.
        Assert.Equal(DayOfWeek.Monday, TranslateSMSDOWToNET(0))
        Assert.Equal(DayOfWeek.Sunday, TranslateSMSDOWToNET(6))
        Assert.Equal(CType(-1, DayOfWeek), TranslateSMSDOWToNET(7))
        ' FirstName is cut to 40 characters, PIN to 10 and EmployeeReference to 128. Other fields,
        ' even a lone space, pass through unchanged.
        Assert.Equal(New String("x"c, 40), TrimField("FirstName", New String("x"c, 50) & "  "))
        Assert.Equal("1234567890", TrimField("PIN", "123456789012"))
        Assert.Equal(New String("x"c, 128), TrimField("EmployeeReference", New String("x"c, 130)))
        Assert.Equal(New String("x"c, 50), TrimField("Other", New String("x"c, 50)))
        Assert.Equal(" ", TrimField("Other", " "))
        Dim level As New ThreatLevelClass("Elevated", 3, Color.Orange)
        ' Orange is shown readable as Yellow, both as a Color and as an ARGB integer. Level 6 has
        ' no entry, so construction throws.
        Assert.Equal(Color.Yellow, level.ColorReadable)
        Assert.Equal(Color.Yellow.ToArgb, level.ColorReadableInt)
        Assert.Throws(Of KeyNotFoundException)(Function() New ThreatLevelClass("Beyond", 6, Color.Red))
    End Sub

End Class
