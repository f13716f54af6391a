Imports System.Data.SqlClient
Imports System.Drawing.Imaging
Imports System.Security.Cryptography

' Tests of the database helpers, through the SQL Server stand-in in stubs/SqlServer.
<Collection("SqlServer")>
Public Class DatabaseTests

    ''' <summary>
    ''' Xunit passes in the fixture that is shared by every class in the "SqlServer" collection, so
    ''' all tests here see the same two databases. Each test therefore first deletes and then
    ''' inserts the rows it depends on, and does not rely on what an earlier test left behind.
    ''' </summary>
    Private ReadOnly Db As SqlServerFixture
    Private ReadOnly Server As String

    Public Sub New(db As SqlServerFixture)
        Me.Db = db
        Server = db.Server
    End Sub

    ''' <summary>
    ''' Runs each statement in turn against the multimaxImport database. Multimax below does the
    ''' same against the multimax database.
    ''' </summary>
    Private Sub Import(ParamArray statements() As String)
        Db.Run("multimaxImport", statements)
    End Sub

    Private Sub Multimax(ParamArray statements() As String)
        Db.Run("multimax", statements)
    End Sub

    <Fact>
    Public Sub ImportErrorScannerShowsFailedRowsAndClearsThem()
        ' Two messages exist, for RecordStatus 2 and 3. The rows use statuses 1 to 4 and are split
        ' over batches B1 and B2, so the filter and the join can both be checked.
        Import("delete from DataImportTable", "delete from MessageTable",
               "insert into MessageTable values (2, 'Bad card'), (3, 'Bad name')",
               "insert into DataImportTable (RecordStatus, BatchReference, LastName) values (1, 'B1', 'Done'), (2, 'B1', 'Ann'), (3, 'B2', 'Bo'), (4, 'B2', 'No message')")
        Dim batch As New ImportErrorScanner With {.Server = Server, .BatchReference = "B1"}
        batch.LoadTable()
        ' B1 holds a status-1 row and a status-2 row, but only one row loads, so the status-1 row
        ' is not counted as an error. That row carries message 2's text and its own LastName.
        Assert.Equal(1, batch.RowCount)
        Assert.Equal("Bad card", batch.table.Rows(0)("Message"))
        Assert.Equal("Ann", batch.table.Rows(0)("LastName"))

        Dim scanner As New ImportErrorScanner With {.Server = Server}
        scanner.LoadTable()
        ' With no batch filter only two of the four rows load. The status-1 row is excluded, and
        ' one B2 row is left out as well.
        Assert.Equal(2, scanner.RowCount)
        Assert.Equal(300, scanner.ImportGrid.Columns(0).Width)
        scanner.Show()
        ' Clicking ClearTable reports 4 records, not 2. So it empties the whole import table,
        ' including rows the grid never showed, and then the form disposes itself.
        Assert.Equal({"Cleared 4 records"}, SqlServerFixture.MessageBoxes(Sub() scanner.ClearTable.PerformClick()))
        Assert.True(scanner.IsDisposed)
        Assert.Equal(0, CInt(Db.Scalar("multimaxImport", "select count(*) from DataImportTable")))

        Dim empty As New ImportErrorScanner With {.Server = Server}
        ' Once the table is empty, LoadTable reports this in a message box instead of showing a
        ' grid.
        Assert.Equal({"There are no import errors"}, SqlServerFixture.MessageBoxes(Sub() empty.LoadTable()))
    End Sub

    <Fact>
    Public Sub ChecksumCreateScriptAndColumnNames()
        Multimax("delete from CompanyTable", "insert into CompanyTable values (1, 'Acme'), (2, NULL), (3, 'Beta')")
        ' Builds the checksum input by hand: each non-null field value followed by a newline, row
        ' by row. The NULL name of company 2 adds nothing, not even a newline, so the input is 1,
        ' Acme, 2, 3, Beta.
        Dim lines = String.Concat({"1", "Acme", "2", "3", "Beta"}.Select(Function(s) s & Environment.NewLine))
        ' The expected value is the SHA-1 hash of the ASCII bytes, written as uppercase hex with
        ' no dashes.
        Dim expected = BitConverter.ToString(New SHA1CryptoServiceProvider().ComputeHash(Text.Encoding.ASCII.GetBytes(lines))).Replace("-", "")
        Assert.Equal(expected, GetTableChecksum(Server, "multimax", "select CompanyID, CompanyName from CompanyTable order by CompanyID"))
        ' A query that fails gives an empty string rather than an exception.
        Assert.Equal("", GetTableChecksum(Server, "multimax", "select * from NoSuchTable"))

        ' The script puts each column on its own tab-indented line, ends every column but the last
        ' with a comma, and uses CRLF line breaks.
        Assert.Equal("CREATE TABLE ReaderTable (" & vbCrLf & vbTab & "ReaderID int," & vbCrLf & vbTab & "ReaderName nvarchar(40)," & vbCrLf & vbTab & "CompanyID int" & vbCrLf & ")",
                     GetCreateTableSQL(Server, "multimax", "ReaderTable"))
        Multimax("create table Blobs (Id uniqueidentifier NULL, Data varbinary(4) NULL, Note nvarchar(max) NULL)",
                 "insert into Blobs values ('0f8fad5b-d9cb-469f-a165-70867728950e', X'0A0B', 'n')")
        ' A uniqueidentifier is hashed as its lowercase text, and varbinary as uppercase hex with
        ' no prefix, so the two bytes 0A and 0B become "0A0B".
        lines = String.Concat({"0f8fad5b-d9cb-469f-a165-70867728950e", "0A0B", "n"}.Select(Function(s) s & Environment.NewLine))
        expected = BitConverter.ToString(New SHA1CryptoServiceProvider().ComputeHash(Text.Encoding.ASCII.GetBytes(lines))).Replace("-", "")
        Assert.Equal(expected, GetTableChecksum(Server, "multimax", "select * from Blobs"))
        ' nvarchar(max) columns keep "max" as their length in the generated script.
        Assert.EndsWith(vbTab & "Note nvarchar(max)" & vbCrLf & ")", GetCreateTableSQL(Server, "multimax", "Blobs"))
        Multimax("drop table Blobs")
        Using cn As New SqlConnection(GetCnString(Server)), cmd As New SqlCommand("select CompanyName, CompanyID from CompanyTable", cn)
            cn.Open()
            Using rdr = cmd.ExecuteReader()
                ' Column names come back in the order the select lists them, not in table order.
                Assert.Equal({"CompanyName", "CompanyID"}, GetSqlDataReaderColumns(rdr))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ConnectionTestsAndClearingSuccessfulImports()
        ' A successful test, with either integrated or SQL login, reports itself through a single
        ' message box.
        Assert.Equal({"Connection OK!"}, SqlServerFixture.MessageBoxes(Sub() TestZALLEDORConnection(Server)))
        Assert.Equal({"Connection OK!"}, SqlServerFixture.MessageBoxes(Sub() TestZALLEDORConnection(Server, "sa", "secret")))
        ' Nothing listens on port 1, so this exercises the failure path. Its message starts with a
        ' fixed prefix followed by the error.
        Dim failed = SqlServerFixture.MessageBoxes(Sub() TestZALLEDORConnection("127.0.0.1,1"))
        Assert.StartsWith("Connection failed.", failed.Single)

        Import("delete from DataImportTable", "insert into DataImportTable (RecordStatus) values (1), (1), (2)")
        ' Only the two rows with RecordStatus 1 are removed, so one row with status 2 remains.
        ClearSucccessfulImportsZALLEDOR(Server)
        Assert.Equal(2L, CLng(Db.Scalar("multimaxImport", "select max(RecordStatus) from DataImportTable")))
        Assert.Equal(1, CInt(Db.Scalar("multimaxImport", "select count(*) from DataImportTable")))
    End Sub

    <Fact>
    Public Sub NameLookups()
        ' Companies 1 and 3 and readers 1, 2 and 4 leave gaps in their IDs. Title 1 has two names
        ' in different companies, and title 2 has a repeated item.
        Multimax("delete from CompanyTable", "delete from ReaderTable", "delete from CardPersonalDataTitleTable", "delete from VisitorPersonalDataTitleTable", "delete from CardHolderPersonalDataXrTable",
                 "insert into CompanyTable values (1, 'Acme'), (3, 'Beta')",
                 "insert into ReaderTable values (2, 'West Door', 1), (1, 'East Door', 1), (4, 'Gate', 3)",
                 "insert into CardPersonalDataTitleTable values (1, 'Badge', 1), (1, 'Pass', 3), (2, 'Car', 3)",
                 "insert into VisitorPersonalDataTitleTable values (1, 'Host', 1)",
                 "insert into CardHolderPersonalDataXrTable values (1, 2, 'Van'), (2, 2, 'Bus'), (3, 2, 'Van'), (3, 1, 'X')")
        ' The result is an array indexed by CompanyID, with length equal to the highest ID plus
        ' one. Unused slots, including slot 0, are Nothing: IDs 1 and 3 give length 4.
        Assert.Equal({Nothing, "Acme", Nothing, "Beta"}, GetZALLEDORCompanyNames(Server))
        ' Only company 1's readers are returned. East Door (ID 1) lands in slot 1 and West Door
        ' (ID 2) in slot 2, although they were inserted the other way round.
        Assert.Equal({Nothing, "East Door", "West Door"}, GetZALLEDORReaderNames(Server, 1, True))
        ' Unfiltered, reader IDs reach 4, so the array has 5 slots.
        Assert.Equal(5, GetZALLEDORReaderNames(Server).Length)
        ' When one title ID has names in several companies, the names are joined with " | ". Title
        ' 1 therefore reads "Badge | Pass".
        Assert.Equal({Nothing, "Badge | Pass", "Car"}, GetZALLEDORPersonalDataTitles(Server))
        ' Filtering by company 3 keeps only that company's name for title 1.
        Assert.Equal({Nothing, "Pass", "Car"}, GetZALLEDORPersonalDataTitles(Server, False, 3))
        ' True reads the visitor title table instead of the card one.
        Assert.Equal({Nothing, "Host"}, GetZALLEDORPersonalDataTitles(Server, True))
        ' Title 2 has the items Van, Bus, Van. The result is distinct and ordered, while the row
        ' (3, 1, 'X') belongs to title 1 and is left out.
        Assert.Equal(New Object() {"Bus", "Van"}, GetZALLEDORDistinctPersonalDataItems(Server, 2))
    End Sub

    <Fact>
    Public Sub ReaderGroupsAndAccessCodes()
        ' Reader group 5 holds readers 2 and 1, and group 6 holds reader 3. Access group 7 reaches
        ' reader 1 directly and group 6 through the group table.
        Multimax("delete from ReaderTable", "delete from ReaderGroupXrTable", "delete from AccessGroupTable", "delete from AccessGroupReaderXrTable", "delete from AccessGroupReaderGroupXrTable",
                 "insert into ReaderTable values (1, 'East', 1), (2, 'West', 1), (3, 'Gate', 1)",
                 "insert into ReaderGroupXrTable values (5, 2), (5, 1), (6, 3)",
                 "insert into AccessGroupTable values (7, 'Staff')",
                 "insert into AccessGroupReaderXrTable values (7, 1, 0)",
                 "insert into AccessGroupReaderGroupXrTable values (7, 6, 0)")
        Assert.Equal({"East", "West"}, GetZALLEDORReaderNamesInGroup(Server, "5", True))
        ' Dictionary order is not fixed, so both sides are compared after sorting by reader ID.
        Assert.Equal(New Dictionary(Of Integer, String) From {{1, "East"}, {2, "West"}}, GetZALLEDORReadersInGroup(Server, 5).OrderBy(Function(kv) kv.Key))
        Assert.Equal({1, 2}, GetZALLEDORReaderIDsInGroup(Server, 5).OrderBy(Function(i) i))
        ' The connection is never opened here, yet it is Open after the call. This overload opens
        ' the connection it is given and leaves it open for the caller to dispose.
        Using cn As New SqlConnection(GetCnString(Server))
            Assert.Equal({3}, GetZALLEDORReaderIDsInGroup(cn, 6))
            Assert.Equal(ConnectionState.Open, cn.State)
        End Using
        ' Access code 7 yields reader 1 from the direct link and reader 3 from group 6, both as
        ' strings.
        Assert.Equal({"1", "3"}, GetZALLEDORReaderIDsInAccessCode(Server, "7").OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub CardholderFaces()
        Dim face As New Bitmap(64, 64)
        Dim random As New Random(1)
        For x = 0 To 63
            For y = 0 To 63
                face.SetPixel(x, y, Color.FromArgb(random.Next(256), random.Next(256), random.Next(256)))
            Next
        Next
        Dim png As New MemoryStream
        face.Save(png, ImageFormat.Png)
        Assert.True(png.Length > 8000)
        ' Card 1 is flagged as having an image and card 2 is not. Card 3 has no row at all, so
        ' HasFace is checked for a present, a flagged-off and a missing card.
        Multimax("delete from CardImageTable", "delete from CardHolderFaceTable", "insert into CardImageTable values (1, 1), (2, 0)")
        Using cn As New SqlConnection(GetCnString(Server)), cmd As New SqlCommand("insert into CardHolderFaceTable values (1, @face)", cn)
            cmd.Parameters.AddWithValue("@face", png.ToArray)
            cn.Open()
            cmd.ExecuteNonQuery()
            Assert.True(HasFace(cn, 1))
            Assert.False(HasFace(cn, 2))
            Assert.False(HasFace(cn, 3))
            Dim image = CType(GetFace(cn, 1), Bitmap)
            Assert.Equal(64, image.Width)
            ' Comparing one pixel shows that the PNG round trip through the table is lossless.
            Assert.Equal(face.GetPixel(10, 20), image.GetPixel(10, 20))
            Assert.Null(GetFace(cn, 2))
        End Using
    End Sub

    <Fact>
    Public Sub SystemVersionAndImportKind()
        Multimax("delete from VersionTable")
        ' An empty VersionTable gives Nothing rather than an exception.
        Assert.Null(GetSMSVersion(Server))
        Multimax("insert into VersionTable values ('7.0', '(120702)')")
        ' The first column supplies major and minor, a missing build becomes 0, and the number in
        ' parentheses becomes the revision: '7.0' with '(120702)' gives 7.0.0.120702.
        Assert.Equal(New Version(7, 0, 0, 120702), GetSMSVersion(Server))
        Assert.False(IsHSE(Server))
        ' IsHSE becomes true only once DataImportTable has an AgencyCode column. The Finally drops
        ' the column again so other tests see the usual schema.
        Import("alter table DataImportTable add AgencyCode nvarchar(10) NULL")
        Try
            Assert.True(IsHSE(Server))
        Finally
            Import("alter table DataImportTable drop column AgencyCode")
        End Try
    End Sub

    ''' <summary>
    ''' The filter is pasted into the SQL text, so callers pass only fixed literals.
    ''' </summary>
    Private Function Logged(Optional where As String = "1 = 1") As DataTable
        Dim table As New DataTable
        Using da As New SqlDataAdapter("select * from TxnImportTable where " & where, GetCnString(Server, "multimaxImport"))
            da.Fill(table)
        End Using
        Return table
    End Function

    <Fact>
    Public Sub LogEventsToTheSystem()
        Import("delete from TxnImportTable")
        ' True marks this event as an alarm.
        LogZALLEDOR(Server, True, "Door forced", "East", #2024-05-06 07:08:09#, "Ann", "Lee")
        ' The row can appear after the call returns, so the table is polled every 100 ms for up to
        ' ten seconds.
        Dim until = Now.AddSeconds(10)
        Do While Logged().Rows.Count = 0 AndAlso Now < until
            Threading.Thread.Sleep(100)
        Loop
        Dim alarm = Logged().Rows(0)
        Assert.Equal({"Door forced", "East", "Ann", "Lee"}, {alarm("WhatField"), alarm("WhereField"), alarm("FirstName"), alarm("LastName")})
        Assert.Equal(#2024-05-06 07:08:09#, alarm("TxnDateTime"))
        ' An alarm is stored with colour &HFF and priority 40.
        Assert.Equal(&HFF, alarm("AlarmColour"))
        Assert.Equal(40, alarm("AlarmPriority"))
        Assert.True(CBool(alarm("Alarm")))

        Multimax("delete from VersionTable", "insert into VersionTable values ('7.1.2', '(30)')")
        Import("delete from TxnImportTable")
        ' Clearing this flag makes the next processing run check the system version and columns
        ' again. Without it, results cached by an earlier test would be reused.
        LogZALLEDORAutoBugWorkaroundsChecked = False
        ' Although priority 10 and colour "Red" are passed, the stored row has priority 20 and
        ' colour 0 for this version. The 4 ends up in CompanyID.
        LogZALLEDORBatch(False, "Event", "West", #2024-05-06 08:00:00#, "Bo", "Kay", 10, "Red", 4)
        LogZALLEDORBatch(True, "Second queue", "Gate", #2024-05-06 09:00:00#, Nothing, Nothing, Queue:=LogZALLEDORBatchQueue2)
        LogZALLEDORBatchProcess(Server)
        Dim plain = Logged().Rows.Cast(Of DataRow).Single
        Assert.Equal({"Event", "West", "20", "0", "4"}, {plain("WhatField"), plain("WhereField"), CStr(plain("AlarmPriority")), CStr(plain("AlarmColour")), CStr(plain("CompanyID"))})
        Assert.Empty(LogZALLEDORBatchQueue)
        Assert.Single(LogZALLEDORBatchQueue2)
        LogZALLEDORBatchProcess(Server, LogZALLEDORBatchQueue2)
        Assert.Equal(&HFF, Logged("WhatField = 'Second queue'").Rows(0)("AlarmColour"))
        ' Processing records the version it found: '7.1.2' with '(30)' becomes 7.1.2.30.
        Assert.Equal(New Version(7, 1, 2, 30), LogAMAGSMSVersion)
        ' These flags are filled from the live table columns while the batch is processed.
        Assert.True(LogZALLEDORTxnImportTableHasCompanyID AndAlso LogZALLEDORTxnImportTableHasCompanyIDDefaultValue AndAlso LogZALLEDORTxnImportTableHasCustomerCode)
    End Sub

    <Fact>
    Public Sub BatchLoggingSplitsLongBatchesPadsForOldVersionsAndFollowsTheColumns()
        Multimax("delete from VersionTable", "insert into VersionTable values ('6.5', '(1)')")
        ' Dropping CustomerCode checks that the insert follows the columns actually present. The
        ' Finally restores the column for later tests.
        Import("delete from TxnImportTable", "alter table TxnImportTable drop column CustomerCode")
        Try
            LogZALLEDORAutoBugWorkaroundsChecked = False
            LogZALLEDORTxnImportTableHasCustomerCode = False
            ' Padded, 52 events fill the first statement of 30,000 characters; the 53rd starts the next.
            For i = 1 To 53
                LogZALLEDORBatch(False, "Event " & i, "Door", Now, "Ann", "Lee")
            Next
            LogZALLEDORBatchProcess(Server)
            ' With the column gone, the flag stays false after processing.
            Assert.False(LogZALLEDORTxnImportTableHasCustomerCode)
            Dim rows = Logged().Rows.Cast(Of DataRow).ToList
            ' All 53 events arrive although they needed two statements.
            Assert.Equal(53, rows.Count)
            ' For version 6.5 text fields are space-padded to their full width: WhatField to 200
            ' characters, LastName to 40.
            Assert.Equal(("Event 53").PadRight(200), rows.Single(Function(r) CStr(r("WhatField")).StartsWith("Event 53 "))("WhatField"))
            Assert.Equal(40, CStr(rows(0)("LastName")).Length)
        Finally
            Import("alter table TxnImportTable add CustomerCode int NULL")
        End Try
    End Sub

    <Fact>
    Public Sub AlarmCategoriesAreCreatedFromThreeHundredUp()
        ' IDs 300 and 302 are taken, which leaves a single gap at 301.
        Multimax("delete from IntegratedModulesTable", "insert into IntegratedModulesTable values (300, 300, 'Existing', 1, 1, 0), (302, 302, 'Other', 1, 1, 0)")
        Dim categories As New Dictionary(Of String, Integer) From {{"Existing", 0}, {"New", 0}, {"Missing", 9}}
        LogZALLEDORCreateAlarmCategories(Server, categories)
        ' "New" receives the first free ID from 300 up, which is 301. The dictionary ends holding
        ' exactly the table's categories, so "Other" is added and "Missing", preset to 9 and
        ' absent from the table, is neither created nor kept.
        Assert.Equal(New Dictionary(Of String, Integer) From {{"Existing", 300}, {"Other", 302}, {"New", 301}}, categories)
        Assert.Equal("New", Db.Scalar("multimax", "select DriverName from IntegratedModulesTable where DriverID = 301 and DriverType = 301"))
    End Sub

    <Fact>
    Public Sub ThreatLevelsFromTheSystem()
        ' ThreatLevels is shared state, so it is cleared before the test and again at its end.
        ThreatLevels.Clear()
        Multimax("delete from ThreatConditionTable", "delete from GeneralInformationTable", "insert into GeneralInformationTable values (2)")
        ' With no threat conditions defined, the level number 2 from GeneralInformationTable gives
        ' a generated name and the colour Blue.
        Dim fallback = GetThreatLevel(Server)
        Assert.Equal("Threat Level 2", fallback.Name)
        Assert.Equal(Color.Blue, fallback.Color)

        ' The colour is stored with red in the low byte: &H302010 reads back as red &H10, green
        ' &H20 and blue &H30.
        Multimax("insert into ThreatConditionTable values (1, 'Low', " & (&H10 Or &H2000 Or &H300000) & "), (2, 'Guarded', 255)")
        GetThreatLevels(Server)
        Assert.Equal(Color.FromArgb(&H10, &H20, &H30).ToArgb, ThreatLevels(1).Color.ToArgb)
        Dim current = GetThreatLevel(Server)
        Assert.Equal("Guarded", current.Name)
        Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb, current.Color.ToArgb)
        ' Red text is shown readable as Blue.
        Assert.Equal(Color.Blue, current.ColorReadable)
        ThreatLevels.Clear()
    End Sub

    ''' <summary>
    ''' Card 10 (CardInfoID 100) reaches reader 1 directly and reader 2 through reader group 5; badge
    ''' format 8 reaches reader 1 through access group 7; time code 3 is Monday 08:00 to 09:00.
    ''' </summary>
    Private Sub AccessRows(Optional cardColumns As String = "0, 0, 0, 0, 0")
        ' cardColumns fills Inactive, ForcedInactive, Lost, StopBadge and IndividualForcedInactive
        ' in that order. The all-zero default is an ordinary active card. The 480 and 540 in
        ' TimePeriodXRTable are minutes after midnight, 8 × 60 and 9 × 60.
        Multimax("delete from CardInfoTable", "delete from CardHolderAccessXrTable", "delete from CardHolderReaderXrTable", "delete from CardHolderReaderGroupXrTable",
                 "delete from CardHolderAccessGroupXrTable", "delete from ReaderTable", "delete from ReaderGroupXrTable", "delete from TimePeriodUsedTable", "delete from TimePeriodXRTable",
                 "delete from BadgeFormatTable", "delete from BadgeAccessXrTable", "delete from BadgeAccessGroupXrTable", "delete from BadgeReaderXrTable", "delete from BadgeReaderGroupXrTable",
                 "delete from AccessGroupTable", "delete from AccessGroupReaderXrTable", "delete from AccessGroupReaderGroupXrTable",
                 "insert into ReaderTable values (1, 'East', 1), (2, 'West', 1), (3, 'Gate', 1)",
                 "insert into CardInfoTable (CardInfoID, CardID, InactiveDateTime, ActiveDateTime, Inactive, ForcedInactive, Lost, StopBadge, IndividualForcedInactive) " &
                    "values (100, 10, '2099-01-01 00:00:00', '2000-01-01 00:00:00', " & cardColumns & ")",
                 "insert into CardHolderAccessXrTable values (50, 10, 1)",
                 "insert into CardHolderReaderXrTable values (50, 1, 3)",
                 "insert into ReaderGroupXrTable values (5, 2)",
                 "insert into CardHolderReaderGroupXrTable values (50, 5, 3)",
                 "insert into TimePeriodUsedTable values (3, 30, 0)",
                 "insert into TimePeriodXRTable values (30, 480, 540)",
                 "insert into BadgeFormatTable values (8, 'Visitor')",
                 "insert into BadgeAccessXrTable values (80, 8, 1, 1, 2, 4)",
                 "insert into AccessGroupTable values (7, 'Staff')",
                 "insert into BadgeAccessGroupXrTable values (80, 7)",
                 "insert into AccessGroupReaderXrTable values (7, 1, 3)")
    End Sub

    <Fact>
    Public Sub AccessDecisionsByCardBadgeAndAccessCodeNames()
        AccessRows()
        Dim monday = #2024-05-06 08:30:00#
        Assert.Equal(ResponseMnemonics.Granted_Access, DoesCardHaveAccess(Server, 10, 1, monday))
        ' Reader 2 is reached only through reader group 5, so the group path is checked as well as
        ' the direct one.
        Assert.Equal(ResponseMnemonics.Granted_Access, DoesCardHaveAccess(Server, 10, 2, monday))
        ' One hour later is 09:30, past the end of the window, and the next day is a Tuesday. Both
        ' are outside time code 3.
        Assert.Equal(ResponseMnemonics.At_Wrong_Time, DoesCardHaveAccess(Server, 10, 1, monday.AddHours(1)))
        Assert.Equal(ResponseMnemonics.At_Wrong_Time, DoesCardHaveAccess(Server, 10, 1, monday.AddDays(1)))
        Assert.Equal(ResponseMnemonics.Granted_Access, DoesCardHaveAccess(Server, 10, 1, monday.AddDays(1), SkipTimeCodeCheck:=True))
        Assert.Equal(ResponseMnemonics.At_Wrong_Door, DoesCardHaveAccess(Server, 10, 3, monday))
        ' Reader 0 skips the reader checks and returns only the card's own status.
        Assert.Equal(ResponseMnemonics.Active, DoesCardHaveAccess(Server, 10, 0, monday))
        ' An unknown CardInfoID gives Unknown_Card even though card 10 exists.
        Assert.Equal(ResponseMnemonics.Unknown_Card, DoesCardHaveAccess(Server, 10, 1, monday, CardInfoID:=999))

        ' With card 0, badge format 8 is checked alone, through access group 7 to reader 1. Threat
        ' level 3 passes, levels 1 and 4 do not, and reader 2 is not reachable this way.
        Assert.Equal(ResponseMnemonics.Granted_Access, DoesCardHaveAccess(Server, 0, 1, monday, 8, ResponseMnemonics.Active, ThreatLevel:=3))
        Assert.Equal(ResponseMnemonics.At_Wrong_Door, DoesCardHaveAccess(Server, 0, 1, monday, 8, ResponseMnemonics.Active, ThreatLevel:=1))
        Assert.Equal(ResponseMnemonics.At_Wrong_Door, DoesCardHaveAccess(Server, 0, 1, monday, 8, ResponseMnemonics.Active, ThreatLevel:=4))
        Assert.Equal(ResponseMnemonics.At_Wrong_Door, DoesCardHaveAccess(Server, 0, 2, monday, 8, ResponseMnemonics.Active, ThreatLevel:=3))
        ' A status other than Active that is passed in is returned unchanged.
        Assert.Equal(ResponseMnemonics.Card_Lost, DoesCardHaveAccess(Server, 0, 1, monday, 8, ResponseMnemonics.Card_Lost, ThreatLevel:=3))

        ' Staff is access group 7, which covers reader 1. The apostrophe in the second name must
        ' not break the lookup.
        Assert.Equal(ResponseMnemonics.Granted_Access, DoesCardHaveAccess(Server, 10, 1, monday, LogicalAccessCodeNames:=New List(Of String) From {"Staff", "O'Brien"}))
        ' When names are given, only the named access codes count, so the card's direct link to
        ' reader 1 is not enough. An empty list grants nothing.
        Assert.Equal(ResponseMnemonics.At_Wrong_Door, DoesCardHaveAccess(Server, 10, 1, monday, LogicalAccessCodeNames:=New List(Of String) From {"Guests"}))
        Assert.Equal(ResponseMnemonics.At_Wrong_Door, DoesCardHaveAccess(Server, 10, 1, monday, LogicalAccessCodeNames:=New List(Of String)))
    End Sub

    <Fact>
    Public Sub AccessDecisionsFollowCardStatusAndThreatLevels()
        AccessRows()
        Dim monday = #2024-05-06 08:30:00#, dueToThreat As Boolean
        ' Level 2 is below the deactivation level 3, so access is granted. At level 3 the card
        ' becomes Inactive and the ByRef flag reports that the threat level caused it.
        Assert.Equal(ResponseMnemonics.Granted_Access, DoesCardHaveAccess(Server, 10, 1, monday, ThreatLevel:=2, DeactivateAtThreatLevel:=3, InactiveDueToThreatLevel:=dueToThreat))
        Assert.False(dueToThreat)
        Assert.Equal(ResponseMnemonics.Inactive, DoesCardHaveAccess(Server, 10, 1, monday, ThreatLevel:=3, DeactivateAtThreatLevel:=3, InactiveDueToThreatLevel:=dueToThreat))
        Assert.True(dueToThreat)

        AccessRows("1, 0, 0, 0, 0")
        dueToThreat = False
        ' A card already marked Inactive is still flagged as inactive due to the threat level.
        Assert.Equal(ResponseMnemonics.Inactive, DoesCardHaveAccess(Server, 10, 1, monday, ThreatLevel:=4, DeactivateAtThreatLevel:=3, InactiveDueToThreatLevel:=dueToThreat))
        Assert.True(dueToThreat)
        AccessRows("1, 1, 0, 0, 0")
        dueToThreat = False
        ' Adding ForcedInactive clears the flag, so the forced state wins over the threat level.
        Assert.Equal(ResponseMnemonics.Inactive, DoesCardHaveAccess(Server, 10, 1, monday, ThreatLevel:=4, DeactivateAtThreatLevel:=3, InactiveDueToThreatLevel:=dueToThreat))
        Assert.False(dueToThreat)
        AccessRows("1, 0, 1, 0, 0")
        Assert.Equal(ResponseMnemonics.Card_Lost, DoesCardHaveAccess(Server, 10, 1, monday))
        AccessRows()
        ' Invalidating the card's access row removes its direct and group reader links, so the
        ' result is At_Wrong_Door.
        Multimax("update CardHolderAccessXrTable set IsValid = 0")
        Assert.Equal(ResponseMnemonics.At_Wrong_Door, DoesCardHaveAccess(Server, 10, 1, monday))
    End Sub

    <Fact>
    Public Sub PreferencesAndNumberAllocation()
        Multimax("delete from PreferencesTable", "delete from SystemAttributeTable", "delete from PreferencesPropBagTable", "delete from CardInfoTable",
                 "insert into PreferencesTable values (1, 14, 0, 1)",
                 "insert into SystemAttributeTable values (777)",
                 "insert into PreferencesPropBagTable values ('PINCodeLength', '6')",
                 "insert into CardInfoTable (CardInfoID, CardID, CardNumber, CredentialCode, SSN) values (1, 1, 1234, 1, 777000001), (2, 2, 1234, 2, 777000002), (3, 3, 99, 5, 777000004)")
        GetSymmetryPreferences(Server)
        Assert.True(VisitorMaxDaysEnabled)
        Assert.Equal(14, VisitorMaxDays)
        Assert.False(AdvanceRetardCheck)
        Assert.True(ShowMultipleCards)
        Assert.Equal(777, ARNPrefix)
        Assert.Equal(6, PINCodeLength)
        ' With prefix 777, numbers 777000001, 777000002 and 777000004 are taken. The result is the
        ' first unused one, 777000003, not one past the largest.
        Assert.Equal(777000003, GetARN(Server))
        ' Card number 1234 already uses credential codes 1 and 2, giving 3. An unused card number
        ' starts at 1.
        Assert.Equal(3, GetCredentialNumber(Server, 1234))
        Assert.Equal(1, GetCredentialNumber(Server, 4321))
        Assert.Throws(Of Exception)(Function() GetARN(""))

        Multimax("delete from PreferencesPropBagTable")
        GetSymmetryPreferences(Server)
        ' Without a PINCodeLength entry the length falls back to 4.
        Assert.Equal(4, PINCodeLength)
        ' ARNPrefix is shared module state, so it is set away from this test's value.
        ARNPrefix = 888
    End Sub

End Class
