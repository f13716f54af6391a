' Shared helpers that read from and write to the access-control system's SQL Server databases:
' lookups for companies, readers, personal-data titles, faces and versions; a decoder for raw
' magnetic-stripe bits; an access check that combines card status, threat level, reader
' assignments and time periods; and event logging into TxnImportTable. Most database helpers open
' their own connection from GetCnString, while a few take a caller's SqlConnection or SqlCommand
' and leave it open. Logging has a direct path, LogZALLEDOR, that writes each event on a
' thread-pool thread. It also has a batched path, where LogZALLEDORBatch fills a locked queue and
' LogZALLEDORBatchProcess drains it into multi-row inserts. Module fields such as ThreatLevels,
' ARNPrefix, PINCodeLength and the TxnImportTable column flags are filled by GetThreatLevels,
' GetSymmetryPreferences and the first batch run, and later calls read them.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Threading
Imports Microsoft.Win32
Imports System.Drawing.Imaging
Imports RenvoLin.CommonDatabase

Public Module ZALLEDORAddon2

#Region "Constants"
	Public Const SMSReaderGUID As String = "{EC55E494-C6D4-4981-904C-154D4132246A}"
	Public Const SMSReaderGroupGUID As String = "{0372CE03-A3D3-4A41-B0EF-7A5F7FA722C2}"
	Public Const SMSAuxOutputGUID As String = "{E4511BF5-4C8D-4203-AA9B-E2C513138B19}"
	Public Const SMSAuxOutputGroupGUID As String = "{1B42B1E4-DF98-4CC2-BFAC-8B883EABECAD}"
	Public Const SMSMonitorPointGUID As String = "{C9B4330D-CD21-4FBE-B16B-F9E761127CC8}"
	Public Const SMSMonitorPointGroupGUID As String = "{B1804765-336B-486E-9725-9163AF4FD3D6}"
	Public Const SMSPredefinedCommandGUID As String = "{07F102C3-B733-45FA-88F2-2BA05C504629}"
	Public Const DefaultPIN As String = "18467004"
#End Region

#Region "Variables"
	''' <summary>
	''' Preference values loaded by GetSymmetryPreferences from PreferencesTable; they keep their
	''' defaults (False or 0) until that method finds a row.
	''' </summary>
	Public VisitorMaxDaysEnabled As Boolean
	Public VisitorMaxDays As Integer
	Public AdvanceRetardCheck As Boolean
	Public ShowMultipleCards As Boolean

	''' <summary>
	''' Maps numeric product IDs to display names. Several names appear under more than one ID, so a
	''' name cannot be turned back into a single ID.
	''' </summary>
	Public SMSProductIDs As New Dictionary(Of Integer, String) From {
		{17000, "Symmetry Professional"},
		{17001, "multiMAX Professional"},
		{17002, "multiMAX - Global"},
		{17003, "Niscayah Security Manager - Professional"},
		{17004, "Niscayah Security Manager - Enterprise"},
		{17005, "Niscayah Security Manager - Global"},
		{17006, "Symmetry Global"},
		{17007, "multiMAX Global"},
		{17008, "ZALLEDOR 350 Access Control System"},
		{17009, "ZALLEDOR 425 Access Control System"},
		{17010, "ZALLEDOR 450 Access Control System"},
		{17011, "ZALLEDOR 475 Access Control System"},
		{17012, "ZALLEDOR 525 Access Control System"},
		{17013, "multiMAX 350 Access Control System"},
		{17014, "multiMAX 425 Access Control System"},
		{17015, "multiMAX 450 Access Control System"},
		{17016, "multiMAX 475 Access Control System"},
		{17017, "multiMAX 525 Access Control System"},
		{17018, "multiMAX - Professional"},
		{17019, "multiMAX - Enterprise"},
		{17020, "Symmetry Enterprise"},
		{17021, "multiMAX Enterprise"},
		{17022, "GCS Security Management - Business"},
		{17023, "Securiton Access Pro - Professional"},
		{17024, "Symmetry Business"},
		{17025, "Niscayah Security Manager - Business"},
		{17026, "multiMAX - Business"},
		{17027, "multiMAX Business"},
		{17035, "Security Management System - Professional"},
		{17036, "Securiton Access Pro - Business"},
		{17037, "Securiton Access Pro - Global"},
		{17038, "Securiton Access Pro - Enterprise"},
		{17039, "Symmetry Business"},
		{17043, "Symmetry Business"},
		{17044, "Symmetry Professional"},
		{17045, "Symmetry Enterprise"},
		{17046, "Symmetry Global"},
		{17047, "Symmetry Video Management System"},
		{17048, "Visualizer Business"},
		{17049, "Visualizer Enterprise"},
		{17050, "Visualizer Global"},
		{17051, "Visualizer Professional"},
		{17052, "One Facility Plus Business"},
		{17053, "One Facility Plus Enterprise"},
		{17054, "One Facility Plus Global"},
		{17055, "One Facility Plus Professional"}}

	''' <summary>
	''' Fixed RGB colours for threat levels 1 to 5.
	''' </summary>
	Public SMSThreatLevel1Color As Color = Color.FromArgb(94, 219, 94)
	Public SMSThreatLevel2Color As Color = Color.FromArgb(77, 159, 225)
	Public SMSThreatLevel3Color As Color = Color.FromArgb(255, 204, 0)
	Public SMSThreatLevel4Color As Color = Color.FromArgb(255, 153, 51)
	Public SMSThreatLevel5Color As Color = Color.FromArgb(255, 51, 0)

	''' <summary>
	''' Custom .NET format string: two-digit month and day, four-digit year, then 24-hour time to
	''' the minute.
	''' </summary>
	Public SMSDateFormat As String = "MM/dd/yyyy HH:mm"

	''' <summary>
	''' Keyed by threat level and filled by GetThreatLevels; GetThreatLevel indexes into it whenever
	''' it holds any entry at all.
	''' </summary>
	Public ThreatLevels As New Dictionary(Of Integer, ThreatLevelClass)
	''' <summary>
	''' Fallback colours keyed 1 to 5. Both the ThreatLevelClass constructor and GetThreatLevel
	''' index this dictionary, so a level outside 1 to 5 throws KeyNotFoundException there.
	''' </summary>
	Public ThreatLevelColorsReadable As New Dictionary(Of Integer, Color) From {
		{1, Color.Green},
		{2, Color.Blue},
		{3, Color.Yellow},
		{4, Color.DarkOrange},
		{5, Color.Red}}
#End Region

#Region "Enums, Types, Dictionaries and Structures"
	''' <summary>
	''' Values 3 and 4 are not defined, so casting them gives an unnamed enum value.
	''' </summary>
	Public Enum VisitorStatusEnum
		Pending = 0
		Active = 1
		Closed = 2
		[Stop] = 5
	End Enum

	Public Enum SMSenDeviceTypes
		ACCESS_CODE_DEVICE = 1000
		ANCILLARY_DEVICE = 65
		AUXOUTPUT_GROUP_DEVICE = 97
		CAMERA_DEVICE = 67
		CAMERA_DV_DEVICE = 93
		CONTROL_INPUT_DEVICE = 70
		CONTROL_INTERCOM_DEVICE = 71
		CONTROL_OUTPUT_DEVICE = 69
		DCU_DEVICE = 68
		DMP_NODE_DEVICE = 90
		DMP_TXION_DEVICE = 81
		DOOR_DEVICE = 66
		DV_DEVICE = 85
		FLOOR_DEVICE = 105
		FLOOR_GROUP = 1
		FLOOR_GROUP_DEVICE = 102
		FLOOR_GROUP_DEVICE64 = 103
		MONITORPNTDIALOUT = 75
		MONITORPOINT_DEVICE = 77
		MONITOR_DEVICE = 73
		MONITOR_GROUP_DEVICE = 109
		NODE_DEVICE = 78
		OUTPUTRELAYX_DEVICE = 88
		OUTPUTRELAYY_DEVICE = 89
		PASSBACK_DEVICE = 80
		READERALMSDIALOUT = 74
		READER_DEVICE = 82
		READER_GROUP = 0
		READER_GROUP_DEVICE = 114
		RELAY_GROUP = 3
		RELAY_READER_GROUP = 2
		SCHEDULED_COMMAND_DEVICE = 1001
		SWITCH_ALARM_DEVICE = 83
		SWITCH_VIDEO_DEVICE = 86
		SYSTEM_DEVICE = 72
		TRIGGER_COMMAND_DEVICE = 1002
		UNUSED_SWITCHER_COMMAND_TABLE = 76
		WORKSTATION_DEVICE = 87
		CLIENT = 95
		SERVER = 101
		AUXILIARY_OUTPUT = 79
		PREDEFINED_COMMAND_DEVICE = 1003
		THREAT_LEVEL_PREDEFINED_COMMAND_DEVICE = 112
	End Enum

	''' <summary>
	''' MonitorPoint_ReturnToSchedule and AuxiliaryOutput_ReturnToSchedule share the value 42, so
	''' converting 42 back to a name cannot tell them apart.
	''' </summary>
	Public Enum SMSCommandMnemonics
		Reader_GrantAccess = 18273
		Reader_LockDoor = 19556
		Reader_UnlockDoor = 21860
		AuxiliaryOutput_OutputOn = 20334
		AuxiliaryOutput_OutputOff = 20326
		AuxiliaryOutput_OutputPulse = 20336
		AuxiliaryOutput_ReturnToSchedule = 42 ' '*'
		MonitorPoint_DisableMonitorPoint = 17520
		MonitorPoint_EnableMonitorPoint = 17776
		MonitorPoint_ReturnToSchedule = 42 ' '*'

		Card_Only = 17261
		Card_Plus_PIN = 17264
		PredefinedCommand_Activate = 17265

		Disable_Fingerprint_Mode = 18022
		Single_Fingerprint_Mode = 18031
		Two_Fingerprints_Mode = 18036

		Keycard_Mode_Off = 19302
		Keycard_Mode_On = 19310
	End Enum

	''' <summary>
	''' Members share values (2 for OutputOn and OutputOff, 3 for both monitor point commands), so
	''' these act as plain numbers per command rather than distinct keys.
	''' </summary>
	Public Enum SMSTailStructures
		AuxiliaryOutput_OutputOn = 2
		AuxiliaryOutput_OutputOff = 2
		AuxiliaryOutput_OutputPulse = 5
		MonitorPoint_DisableMonitorPoint = 3
		MonitorPoint_EnableMonitorPoint = 3
	End Enum

	''' <summary>
	''' Active, Stop and Pending are produced locally by GetCardStatus. Unknown is 0, the default of
	''' an unassigned variable, and GetCardStatus and DoesCardHaveAccess use it as the state before
	''' any status is chosen.
	''' </summary>
	Public Enum ResponseMnemonics
		Unknown = 0
		Active = -1
		[Stop] = -2
		Pending = -3
		Forced_Inactive = -4
		Invalid_Due_to_Threat_Level = -5
		Granted_Access = 17238
		At_Wrong_Time = &H4354
		At_Wrong_Door = &H4357
		Card_Expired = &H4578
		Inactive = &H436E
		Unknown_Card = &H4355
		Wrong_Hand_Template = &H4348
		Unknown_Fingerprint = &H4359
		Cardwatch = &H4377
		Wrong_Issue_Number = &H4349
		Card_Lost = &H434C
		Wrong_PIN = &H4350
	End Enum

	''' <summary>
	''' Deletes every row in the import database's DataImportTable whose RecordStatus is 1. Errors
	''' only reach debug output, so the caller gets no exception back.
	''' </summary>
	Public Sub ClearSucccessfulImportsZALLEDOR(ByVal ZALLEDORServer As String)

		Dim Cn As New SqlConnection(GetCnString(ZALLEDORServer, "multimaxImport"))
		Dim Cmd As New SqlCommand("delete from DataImportTable where RecordStatus = 1", Cn)

		Try
			Cn.Open()
			Cmd.ExecuteNonQuery()

		Catch ex As Exception
			Debug.WriteLine("ERROR: ClearSucccessfulImportsZALLEDOR: " & ex.Message)
		Finally
			Cn.Close()
		End Try

	End Sub

	Sub TestZALLEDORConnection(ByVal server As String)

		' Opens and closes a connection to prove the server is reachable, then reports the result
		' in a message box, showing the exception text on failure.
		Dim Cn As New SqlConnection(GetCnString(server, , , , , , 15))
		Cursor.Current = Cursors.WaitCursor

		Try
			Cn.Open()
			Cn.Close()
			MsgBox("Connection OK!", MsgBoxStyle.Information)

		Catch ex As Exception
			MsgBox("Connection failed." & vbCr & vbCr & ex.Message, MsgBoxStyle.Exclamation)

		End Try

	End Sub

	''' <summary>
	''' Same check as the other overload, but passes the SQL login and password to GetCnString with
	''' its fourth argument True.
	''' </summary>
	Sub TestZALLEDORConnection(ByVal server As String, ByVal sqluser As String, ByVal sqlpass As String)

		Dim Cn As New SqlConnection(GetCnString(server, , , True, sqluser, sqlpass, 15))
		Cursor.Current = Cursors.WaitCursor

		Try
			Cn.Open()
			Cn.Close()
			MsgBox("Connection OK!", MsgBoxStyle.Information)

		Catch ex As Exception
			MsgBox("Connection failed." & vbCr & vbCr & ex.Message, MsgBoxStyle.Exclamation)

		End Try

	End Sub

	''' <summary>
	''' Builds an array indexed by CompanyID, growing it with ReDim Preserve whenever a larger ID
	''' appears. For IDs 1 and 3 the result has length 4, with slots 0 and 2 left Nothing, so
	''' callers must expect gaps.
	''' </summary>
	Function GetZALLEDORCompanyNames(ByVal server As String) As String()

		Dim Names(0) As String, Cmd As New SqlCommand, Rdr As SqlDataReader

		Dim Cn As New SqlConnection(GetCnString(server))
		Cn.Open()
		Cmd.Connection = Cn
		Cmd.CommandText = "Select CompanyName, CompanyID From CompanyTable"
		Rdr = Cmd.ExecuteReader

		Do While Rdr.Read()
			' Rdr values are late-bound, so the ID column is compared as a number against the
			' current upper bound.
			If Rdr("CompanyID") > Names.GetUpperBound(0) Then _
				ReDim Preserve Names(Rdr("CompanyID"))
			Names(Rdr("CompanyID")) = SafeNull(Rdr("CompanyName"))
		Loop

		Rdr.Close()
		Cn.Close()

		Return Names

	End Function

	''' <summary>
	''' Same ID-indexed array as GetZALLEDORCompanyNames, but for readers. companyID -1 selects all
	''' readers; any other value filters by that company.
	''' </summary>
	Function GetZALLEDORReaderNames(ByVal server As String, Optional ByVal companyID As Integer = -1, Optional ByVal sort As Boolean = False) As String()

		Dim Names(0) As String, Cmd As New SqlCommand, Rdr As SqlDataReader

		Dim Cn As New SqlConnection(GetCnString(server))
		Cn.Open()
		Cmd.Connection = Cn
		If companyID = -1 Then
			Cmd.CommandText = "Select ReaderName, ReaderID From ReaderTable"
		Else
			Cmd.CommandText = "Select ReaderName, ReaderID From ReaderTable Where CompanyID = " & companyID
		End If
		If sort Then
			Cmd.CommandText &= " order by readername"
		End If
		Rdr = Cmd.ExecuteReader

		Do While Rdr.Read()
			If Rdr("ReaderID") > Names.GetUpperBound(0) Then _
				ReDim Preserve Names(Rdr("ReaderID"))
			Names(Rdr("ReaderID")) = SafeNull(Rdr("ReaderName"))
		Loop

		Rdr.Close()
		Cn.Close()

		Return Names

	End Function

	''' <summary>
	''' Returns titles in an array indexed by PersonalDataID. It starts from an empty array (upper
	''' bound -1), so the first row always triggers ReDim.
	''' </summary>
	Function GetZALLEDORPersonalDataTitles(ByVal server As String, Optional ByVal visitor As Boolean = False, Optional ByVal companyID As Integer = 0) As String()

		Dim Names(-1) As String

		Using Cn As New SqlConnection(GetCnString(server))
			Cn.Open()

			Using Cmd As New SqlCommand("", Cn)
				If companyID <> 0 Then
					'for global dbs, each company has different personaldata titles. so we filter depending 
					'on which company the receiving object is assigned to.
					Cmd.CommandText = "Select * From CardPersonalDataTitleTable Where CompanyID = " & companyID
				Else
					Cmd.CommandText = "Select * From CardPersonalDataTitleTable"
				End If
				If visitor Then
					' Switches the query to VisitorPersonalDataTitleTable. The replace only
					' touches the table name because no other text in either query contains
					' "Card".
					Cmd.CommandText = Cmd.CommandText.Replace("Card", "Visitor")
				End If

				Using Rdr As SqlDataReader = Cmd.ExecuteReader()
					Do While Rdr.Read
						If Rdr("PersonalDataID") > Names.GetUpperBound(0) Then _
							ReDim Preserve Names(Rdr("PersonalDataID"))

						'companies can have multiple titles for the same personaldataid. 
						'we show them all. best we can do for now.
						If Names(Rdr("PersonalDataID")) = "" Then
							' An empty slot compares equal to "" even while it still holds
							' Nothing, so the first title for an ID is stored as it is.
							Names(Rdr("PersonalDataID")) = SafeNull(Rdr("PersonalDataTitle"))
						Else
							' Later titles for the same ID are appended; for example "Dept" then
							' "Division" gives "Dept | Division".
							Names(Rdr("PersonalDataID")) &= " | " & SafeNull(Rdr("PersonalDataTitle"))
						End If
					Loop
				End Using
			End Using

		End Using
		Return Names

	End Function

	''' <summary>
	''' Reports whether CardImageTable flags a face image for the card, reading only the first
	''' matching row. No row, or any exception, gives False. The connection is opened if needed and
	''' left open for the caller.
	''' </summary>
	Function HasFace(ByVal cn As SqlConnection, ByVal cardid As Integer) As Boolean

		Dim Rdr As SqlDataReader

		Try
			If cn.State <> ConnectionState.Open Then cn.Open()

			'faces are stored in CardImage table, not CardHolderImage table.
			Dim Cmd As New SqlCommand("select ImageFile from CardImageTable where cardid = " & cardid, cn)
			Rdr = Cmd.ExecuteReader

			If Rdr.Read = True Then
				'in CardImageTable, ImageFile shows whether face image is present. actual data is in a separate column.
				If Rdr("ImageFile") = True Then
					Return True
				Else
					Return False
				End If
			Else
				Return False
			End If

		Catch ex As Exception
			Return False

		Finally
			Try
				If Rdr IsNot Nothing Then Rdr.Close()
			Catch
			End Try

		End Try

	End Function

	''' <summary>
	''' Loads the first CardHolderFaceTable row for the card into an Image. No row, or any
	''' exception, returns Nothing. Like HasFace, it leaves the caller's connection open.
	''' </summary>
	Function GetFace(ByVal cn As SqlConnection, ByVal cardid As Integer) As Image

		Dim Rdr As SqlDataReader, m As MemoryStream

		Try
			If cn.State <> ConnectionState.Open Then cn.Open()
			Dim Cmd As New SqlCommand("select Face from CardHolderFaceTable where cardid = " & cardid, cn)

			Rdr = Cmd.ExecuteReader

			If Rdr.Read = True Then
				m = New MemoryStream(CType(Rdr("Face"), Byte()))
				Dim i As Image = Image.FromStream(m)
				' The image reads from its stream for as long as it lives, so it is not closed here.
				m = Nothing
				' Because m was cleared just above, the Finally block skips m.Close, and the
				' stream stays usable by the returned image.
				Return i
			End If

		Catch ex As Exception
		Finally
			Try
				If Rdr IsNot Nothing Then Rdr.Close()
				' m is still set here only when no image was returned from the stream, for example
				' when Image.FromStream threw, so only then is the stream closed.
				If m IsNot Nothing Then m.Close()
			Catch
			End Try

		End Try

	End Function

	''' <summary>
	''' Reads the first VersionTable row and converts it with GetSMSVersionFromDataReader. With no
	''' row, the function reaches its end without Return and gives Nothing.
	''' </summary>
	Function GetSMSVersion(ByVal Server As String) As Version

		Using Cn As New SqlConnection(GetCnString(Server))
			Cn.Open()
			Using Cmd As New SqlCommand("Select top 1 ReleaseVersion, BuildLevel From VersionTable", Cn)
				Using Rdr As SqlDataReader = Cmd.ExecuteReader
					If Rdr.Read Then
						Return GetSMSVersionFromDataReader(Rdr)
					End If
				End Using
			End Using
		End Using

	End Function

	Function GetSMSVersionFromDataReader(ByVal Rdr As SqlDataReader) As Version

		Dim v As New Version
		Try
			v = New Version(CStr(Rdr("ReleaseVersion")))
			v = New Version(v.Major, If(v.Minor = -1, 0, v.Minor), If(v.Build = -1, 0, v.Build),
							SafeInt(CStr(Rdr("BuildLevel")).Trim("("c, ")"c)))
		Catch ex As Exception
			Debug.WriteLine("GetSMSVersion: " & ex.Message)

		End Try

		Return v

	End Function

	''' <summary>
	''' Returns True only if DataImportTable in the import database has an AgencyCode column.
	''' SchemaOnly fetches column metadata without rows, and any error leaves the function result at
	''' its default, False.
	''' </summary>
	Function IsHSE(Server As String) As Boolean

		Dim Cn As New SqlConnection(GetCnString(Server, "multimaxImport"))
		Dim Cmd As New SqlCommand("", Cn)
		Dim Rdr As SqlDataReader

		Try
			Cn.Open()
			Cmd.CommandText = "select * from DataImportTable"
			Rdr = Cmd.ExecuteReader(CommandBehavior.SchemaOnly)

			For Each r As System.Data.DataRow In Rdr.GetSchemaTable.Rows
				If r("ColumnName") = "AgencyCode" Then
					IsHSE = True
					Exit For
				End If
			Next

			Rdr.Close()

		Catch ex As Exception
		Finally
			Cn.Close()

		End Try

	End Function

	''' <summary>
	''' Builds its own connection string (integrated security, catalog multimax) rather than calling
	''' GetCnString. Names come back in query order, one entry per row.
	''' </summary>
	Function GetZALLEDORReaderNamesInGroup(ByVal server As String, ByVal readergroupid As String, Optional ByVal sort As Boolean = False) As String()

		Dim cmd As New SqlCommand, Rdr As SqlDataReader

		Dim CnStr As New SqlConnectionStringBuilder
		Dim Cn As New SqlConnection
		CnStr.DataSource = server
		CnStr.InitialCatalog = "multimax"
		CnStr.IntegratedSecurity = True
		Cn.ConnectionString = CnStr.ConnectionString
		Cn.Open()
		cmd.Connection = Cn
		cmd.CommandText = "SELECT     ReaderTable.ReaderName, ReaderTable.ReaderID " & _
			"FROM         ReaderGroupXrTable INNER JOIN " & _
			"                      ReaderTable ON ReaderGroupXrTable.ReaderID = ReaderTable.ReaderID " & _
			"WHERE     ReaderGroupXrTable.ReaderGroupID = @ReaderGroupID"
		' The group ID is bound as a parameter rather than concatenated into the SQL text.
		cmd.Parameters.AddWithValue("@ReaderGroupID", readergroupid)
		If sort Then cmd.CommandText &= " order by ReaderName"
		Rdr = cmd.ExecuteReader

		Dim arrlist As New ArrayList

		Do While Rdr.Read()
			arrlist.Add(SafeNull(Rdr("ReaderName")))
		Loop

		Rdr.Close()
		Cn.Close()

		Return arrlist.ToArray(GetType(String))

	End Function

	''' <summary>
	''' Returns a dictionary from ReaderID to ReaderName for every reader in the group. A reader
	''' listed twice in ReaderGroupXrTable just overwrites its own entry.
	''' </summary>
	Function GetZALLEDORReadersInGroup(ByVal Server As String, ByVal ReaderGroupID As Integer) As Dictionary(Of Integer, String)

		Dim Retr As New Dictionary(Of Integer, String)

		Using Cn As New SqlConnection(GetCnString(Server))
			Cn.Open()
			Using Cmd As New SqlCommand("select ReaderName, ReaderTable.ReaderID from ReaderGroupXrTable" & _
					  " inner join ReaderTable on ReaderGroupXrTable.ReaderID = ReaderTable.ReaderID" & _
					  " where ReaderGroupID = " & ReaderGroupID, Cn)
				Using Rdr As SqlDataReader = Cmd.ExecuteReader()
					Do While Rdr.Read()
						Retr(CInt(Rdr("ReaderID"))) = CStr(Rdr("ReaderName"))
					Loop
				End Using
			End Using
		End Using

		Return Retr

	End Function

	''' <summary>
	''' Opens Cn if it is not already open and never closes it, so the caller owns the connection.
	''' The Server overload below wraps this call in a Using block.
	''' </summary>
	Function GetZALLEDORReaderIDsInGroup(ByVal Cn As SqlConnection, ByVal ReaderGroupID As Integer) As List(Of Integer)

		Dim Retr As New List(Of Integer)

		If Cn.State <> ConnectionState.Open Then Cn.Open()
		Using Cmd As New SqlCommand("select ReaderID from ReaderGroupXrTable" & _
				  " where ReaderGroupID = " & ReaderGroupID, Cn)
			Using Rdr As SqlDataReader = Cmd.ExecuteReader()
				Do While Rdr.Read()
					Retr.Add(CInt(Rdr("ReaderID")))
				Loop
			End Using
		End Using

		Return Retr

	End Function

	Function GetZALLEDORReaderIDsInGroup(ByVal Server As String, ByVal ReaderGroupID As Integer) As List(Of Integer)

		Using Cn As New SqlConnection(GetCnString(Server))
			Return GetZALLEDORReaderIDsInGroup(Cn, ReaderGroupID)
		End Using

	End Function

	''' <summary>
	''' Collects reader IDs reachable from the access group either directly
	''' (AccessGroupReaderXrTable) or through reader groups (AccessGroupReaderGroupXrTable joined to
	''' ReaderGroupXrTable). UNION drops IDs found both ways, and the IDs come back as strings.
	''' </summary>
	Function GetZALLEDORReaderIDsInAccessCode(ByVal server As String, ByVal accesscodeid As String) As String()

		Dim cmd As New SqlCommand, Rdr As SqlDataReader

		Dim CnStr As New SqlConnectionStringBuilder
		Dim Cn As New SqlConnection
		CnStr.DataSource = server
		CnStr.InitialCatalog = "multimax"
		CnStr.IntegratedSecurity = True
		Cn.ConnectionString = CnStr.ConnectionString
		Cn.Open()
		cmd.Connection = Cn
		cmd.CommandText = "SELECT distinct     AccessGroupReaderXrTable.ReaderID " & _
			"FROM         AccessGroupTable INNER JOIN " & _
			"                      AccessGroupReaderXrTable ON AccessGroupTable.AccessGroupID = AccessGroupReaderXrTable.AccessGroupID " & _
			"WHERE     (AccessGroupTable.AccessGroupID = @AccessCodeID)" & _
			" " & _
			" union " & _
			" " & _
			"SELECT distinct    ReaderGroupXrTable.ReaderID " & _
			"FROM         AccessGroupTable INNER JOIN " & _
			"                      AccessGroupReaderGroupXrTable ON AccessGroupTable.AccessGroupID = AccessGroupReaderGroupXrTable.AccessGroupID INNER JOIN " & _
			"                      ReaderGroupXrTable ON AccessGroupReaderGroupXrTable.ReaderGroupID = ReaderGroupXrTable.ReaderGroupID " & _
			"WHERE     (AccessGroupTable.AccessGroupID = @AccessCodeID)"
		cmd.Parameters.AddWithValue("@AccessCodeID", accesscodeid)

		Rdr = cmd.ExecuteReader

		Dim arrlist As New ArrayList

		Do While Rdr.Read()
			arrlist.Add(SafeNull(Rdr("ReaderID")))
		Loop

		Rdr.Close()
		Cn.Close()

		Return arrlist.ToArray(GetType(String))

	End Function

	''' <summary>
	''' Returns the distinct values stored for one personal-data field across all cardholders,
	''' sorted by the database. Items are raw column values, so a NULL comes back as DBNull rather
	''' than as a string.
	''' </summary>
	Function GetZALLEDORDistinctPersonalDataItems(ByVal server As String, ByVal id As Integer) As Object()

		Dim Cmd As New SqlCommand, Rdr As SqlDataReader

		Dim CnStr As New SqlConnectionStringBuilder
		Dim Cn As New SqlConnection
		CnStr.DataSource = server
		CnStr.InitialCatalog = "multimax"
		CnStr.IntegratedSecurity = True
		Cn.ConnectionString = CnStr.ConnectionString
		Cn.Open()
		Cmd.Connection = Cn
		Cmd.CommandText = "select distinct personaldataitem from cardholderpersonaldataxrtable where personaldataid = " & id & " order by personaldataitem"

		Rdr = Cmd.ExecuteReader

		Dim arrlist As New ArrayList

		Do While Rdr.Read()
			arrlist.Add(Rdr("PersonalDataItem"))
		Loop

		Rdr.Close()
		Cn.Close()

		Return arrlist.ToArray

	End Function

	''' <summary>
	''' Splits a decoded 12-digit stripe number into two 6-digit halves with leading zeros removed.
	''' Example: "000123004567" gives "123" and "4567". A failed decode returns "0", which compares
	''' equal to 0, so both fields fall through to "0"; an all-zero half also becomes "0".
	''' </summary>
	Function MagstripeDecodeFields(ByVal RawBytes() As Byte) As String()

		Dim Fields(1) As String
		Dim Decoded As String = MagstripeDecode(RawBytes)
		If Decoded <> 0 Then
			Fields(0) = Decoded.Substring(0, 6).TrimStart("0")
			Fields(1) = Decoded.Substring(6, 6).TrimStart("0")
		End If

		If Fields(0) = "" Then Fields(0) = 0
		If Fields(1) = "" Then Fields(1) = 0
		Return Fields

	End Function

	''' <summary>
	''' Turns the raw bytes into a string of bits, most significant bit of each byte first. It then
	''' tries forward decoding at bit offsets 0 to 4 and reverse decoding at offsets 4 to 8. The
	''' first attempt whose text starts with ";" and whose next 12 characters are numeric wins. If
	''' none does, the function returns 0, which the String return type turns into "0".
	''' </summary>
	Function MagstripeDecode(ByVal RawBytes() As Byte) As String

		Try
			Dim sBinary As String
			Dim DecodedForward As String, DecodedReverse As String
			Dim sb As New StringBuilder

			'convert the byte array to binary
			For Each Item As Byte In RawBytes
				' Example: byte 5 becomes "00000101". PadLeft keeps every byte at eight bits, so
				' bit positions stay aligned across bytes.
				sb.Append(Convert.ToString(Item, 2).PadLeft(8, "0"c))
			Next
			sBinary = sb.ToString

			'try the decode forwards
			For index As Integer = 0 To 4
				' Bit offsets 0 to 4 cover start padding of any length modulo 5 from the left. An
				' exception for an offset just moves on to the next one.
				Try
					DecodedForward = MagstripeDecodeForward(sBinary, index)
					' ";" marks the start of the data, and the 12 characters after it are taken as
					' the number. A decode shorter than 13 characters throws in Substring and is
					' skipped by the inner Catch.
					If DecodedForward(0) = ";" Then
						DecodedForward = DecodedForward.Substring(1, 12)
						Debug.WriteLine("forward decode " & index & ": " & DecodedForward)
						If IsNumeric(DecodedForward) Then Return DecodedForward
					End If
				Catch ex As Exception
				End Try
			Next

			'try the decode backwards
			For index As Integer = 4 To 8
				Try
					' Reverse offsets start at 4, so the first 4-bit read at Length - index always
					' fits inside the string; offsets up to 8 allow up to four trailing padding
					' bits.
					DecodedReverse = MagstripeDecodeReverse(sBinary, index)
					If DecodedReverse(0) = ";" Then
						DecodedReverse = DecodedReverse.Substring(1, 12)
						Debug.WriteLine("reverse decode " & index & ": " & DecodedReverse)
						If IsNumeric(DecodedReverse) Then Return DecodedReverse
					End If
				Catch ex As Exception
				End Try
			Next

		Catch ex As Exception
			Debug.WriteLine("MagstripeDecode: " & ex.Message)

		End Try

		' The integer 0 converts to the string "0", which MagstripeDecodeFields recognises as a
		' failed decode.
		Return 0

	End Function

	''' <summary>
	''' Reads one character per 5 bits. The first 4 bits, least significant first, give a value that
	''' is added to 48 (the code of "0"), and the fifth bit is skipped. Example: bits "11010" give
	''' "1101", reversed "1011" = 11, and Chr(59) is ";". The loop stops once fewer than 4 bits
	''' remain.
	''' </summary>
	Function MagstripeDecodeForward(ByVal Binary As String, ByVal Start_ As Integer) As String

		Dim sb As New StringBuilder, index As Integer
		Dim s1 As String, s2 As Char
		'starting from the left, ignoring start padding
		For x As Integer = Start_ To Binary.Length - 4 Step 5
			s1 = Binary.Substring(x, 4)
			index = Convert.ToInt32(Common.ReverseString(s1), 2)
			s2 = Chr(index + 48)
			sb.Append(s2)
		Next

		Return sb.ToString

	End Function

	''' <summary>
	''' Walks 5-bit groups from the right end toward the start. Each 4-bit group is read without
	''' reversing it, so its leftmost bit counts as the most significant. Example: "1011" reads as
	''' 11 and gives ";".
	''' </summary>
	Function MagstripeDecodeReverse(ByVal Binary As String, ByVal Start_ As Integer) As String

		Dim sb As New StringBuilder, index As Integer, s1 As String, s2 As Char
		'starting from the right, ignoring start padding
		For x As Integer = Binary.Length - Start_ To 0 Step -5
			s1 = Binary.Substring(x, 4)
			index = Convert.ToInt32(s1, 2)
			s2 = Chr(index + 48)
			sb.Append(s2)
		Next

		Return sb.ToString

	End Function

	'========================================================================================================================
	'************************************************** Structures **********************************************************
	'========================================================================================================================
	Public Structure LogZALLEDORStruct
		''' <summary>
		''' Set only by LogZALLEDOR. Batch entries leave it empty because LogZALLEDORBatchProcess
		''' takes the server as an argument.
		''' </summary>
		Public ZALLEDORServer As String
		Public Alarm As Boolean
		Public AlarmPriority As Integer
		Public AlarmColor As String

		Public What As String
		Public Where As String
		Public [When] As Date
		Public FirstName As String
		Public LastName As String
		Public CompanyID As Integer
		Public DeviceID As Integer
		Public DeviceType As Integer
		Public ResponseMnemonic As ResponseMnemonics
		Public CardNumber As Integer
		Public CustomerCode As Integer
	End Structure

#End Region

#Region "Log Event"
	'===========================================================================================================================
	'******************************************** Log Events to ZALLEDOR **************************************************
	'===========================================================================================================================

	Private Sub LogZALLEDORThread(ByVal params As LogZALLEDORStruct)
		'=====================
		'on another thread...
		'=====================

		Try
			' Runs on a thread-pool thread queued by LogZALLEDOR and writes one row to
			' TxnImportTable in the import database. Any error only goes to debug output, and
			' nothing retries the event.
			Using Cn As New SqlConnection(GetCnString(params.ZALLEDORServer, "multimaximport", , , , , 120))
				Cn.Open()
				Dim Cmd As New SqlCommand("", Cn)

				' Non-alarm events are written with black colour and priority 80, whatever the
				' caller passed. Alarm becomes 1 or 0 because CInt(True) is -1 and Math.Abs makes
				' it 1. TimeZone is always an empty string, and the date uses the default ToString
				' of the current culture.
				Cmd.CommandText = "insert into TxnImportTable " & _
								  "(TxnDateTime, WhatField, WhereField, FirstName, LastName, TimeZone, AlarmColour, AlarmPriority, Alarm) " & _
								  "values " & _
								  "('" & EscapeSQL(params.When.ToString) & "'" & _
								  ", '" & EscapeSQL(params.What) & "'" & _
								  ", '" & EscapeSQL(params.Where) & "'" & _
								  ", '" & EscapeSQL(params.FirstName) & "'" & _
								  ", '" & EscapeSQL(params.LastName) & "'" & _
								  ", ''" & _
								  ", " & If(params.Alarm, Common.ColorToBGR(params.AlarmColor), Common.ColorToBGR(Color.Black)) & _
								  ", " & If(params.Alarm, params.AlarmPriority, 80) & _
								  ", " & Math.Abs(CInt(params.Alarm)) & _
								  ")"
				Cmd.ExecuteNonQuery()

				Cn.Close()
			End Using

		Catch ex As Exception
			Debug.WriteLine("ERROR: LogZALLEDORThread: " & ex.Message)

		End Try

	End Sub

	''' <summary>
	''' Copies the arguments into a LogZALLEDORStruct, cuts their lengths, and hands the struct to
	''' the thread pool. The call returns before the row is written and never reports whether the
	''' insert succeeded.
	''' </summary>
	Public Sub LogZALLEDOR(ByVal ZALLEDORServer As String, ByVal Alarm As Boolean, ByVal What As String, ByVal Where As String, ByVal [When] As Date, ByVal FirstName As String, ByVal LastName As String, Optional ByVal AlarmPriority As Integer = 40, Optional ByVal AlarmColor As String = "Red", Optional ByVal CompanyID As Integer = 0)

		Dim params As New LogZALLEDORStruct
		params.ZALLEDORServer = ZALLEDORServer
		params.Alarm = Alarm
		params.AlarmPriority = AlarmPriority
		params.AlarmColor = AlarmColor

		' What and Where are cut to 200 characters, and the names to 40. Unlike LogZALLEDORBatch, this
		' method does not replace Nothing with an empty string.
		If What.Length > 200 Then What = What.Substring(0, 200)
		params.What = What

		If Where.Length > 200 Then Where = Where.Substring(0, 200)
		params.Where = Where

		params.When = [When]

		If FirstName.Length > 40 Then FirstName = FirstName.Substring(0, 40)
		params.FirstName = FirstName

		If LastName.Length > 40 Then LastName = LastName.Substring(0, 40)
		params.LastName = LastName

		params.CompanyID = CompanyID

		'=====================
		'fire and forget
		'=====================
		ThreadPool.QueueUserWorkItem(Sub(x) LogZALLEDORThread(CType(x, LogZALLEDORStruct)), params)
	End Sub

	''' <summary>
	''' Two independent queues, each with its own processing flag. Callers pick one through the
	''' Queue argument of LogZALLEDORBatch and LogZALLEDORBatchProcess, and Nothing means the first.
	''' </summary>
	Public LogZALLEDORBatchQueue As New List(Of LogZALLEDORStruct)
	Public LogZALLEDORBatchQueue2 As New List(Of LogZALLEDORStruct)
	''' <summary>
	''' True only while LogZALLEDORBatchProcess holds the lock on the matching queue.
	''' LogZALLEDORBatch reads it without locking to decide how to enqueue.
	''' </summary>
	Private LogZALLEDORBatchProcessing As Boolean
	Private LogZALLEDORBatchProcessing2 As Boolean
	''' <summary>
	''' Column flags for TxnImportTable, filled once by the schema query in LogZALLEDORBatchProcess.
	''' They decide which optional columns every later insert names.
	''' </summary>
	Public LogZALLEDORTxnImportTableHasCompanyID As Boolean
	Public LogZALLEDORTxnImportTableHasCompanyIDDefaultValue As Boolean
	Public LogZALLEDORTxnImportTableHasDeviceID As Boolean
	Public LogZALLEDORTxnImportTableHasDeviceType As Boolean
	Public LogZALLEDORTxnImportTableHasResponseMnemonic As Boolean
	Public LogZALLEDORTxnImportTableHasCardNumber As Boolean
	Public LogZALLEDORTxnImportTableHasCustomerCode As Boolean
	''' <summary>
	''' Version read alongside the column flags. It stays Nothing if VersionTable has no row, which
	''' keeps the padding workaround on.
	''' </summary>
	Public LogAMAGSMSVersion As Version
	''' <summary>
	''' Set after the first schema probe completes, so later batch runs skip it. Being module-wide,
	''' it makes every server share one probe result.
	''' </summary>
	Public LogZALLEDORAutoBugWorkaroundsChecked As Boolean

	''' <summary>
	''' Normalises an event and adds it to a queue without touching the database. An alarm keeps the
	''' caller's priority and colour; a plain event gets priority 20 and black unless
	''' EventColorSpecified is True. Nothing strings become empty and are cut to 200 characters
	''' (What, Where) or 40 (names). DeviceID, DeviceType, ResponseMnemonic, CardNumber and
	''' CustomerCode are left at zero.
	''' </summary>
	Public Sub LogZALLEDORBatch(ByVal Alarm As Boolean, ByVal What As String, ByVal Where As String, ByVal [When] As Date, ByVal FirstName As String, ByVal LastName As String, Optional ByVal AlarmPriority As Integer = 40, Optional ByVal AlarmColor As String = "Red", Optional ByVal CompanyID As Integer = 0, Optional ByVal EventColorSpecified As Boolean = False, Optional Queue As List(Of LogZALLEDORStruct) = Nothing)

		Dim params As New LogZALLEDORStruct
		params.Alarm = Alarm

		' An empty colour name becomes "Black" before the branch below, so even an alarm never
		' carries an empty colour.
		If AlarmColor = "" Then AlarmColor = "Black"

		'for regular event if color isn't specified, we use defaults

		If Alarm Then
			params.AlarmPriority = AlarmPriority
			params.AlarmColor = AlarmColor
		ElseIf Not EventColorSpecified Then
			params.AlarmPriority = 20
			params.AlarmColor = "Black"
		Else
			params.AlarmPriority = AlarmPriority
			params.AlarmColor = AlarmColor
		End If

		If What Is Nothing Then What = ""
		If What.Length > 200 Then What = What.Substring(0, 200)
		params.What = What

		If Where Is Nothing Then Where = ""
		If Where.Length > 200 Then Where = Where.Substring(0, 200)
		params.Where = Where

		params.When = [When]

		If FirstName Is Nothing Then FirstName = ""
		If FirstName.Length > 40 Then FirstName = FirstName.Substring(0, 40)
		params.FirstName = FirstName

		If LastName Is Nothing Then LastName = ""
		If LastName.Length > 40 Then LastName = LastName.Substring(0, 40)
		params.LastName = LastName

		params.CompanyID = CompanyID

		If Queue Is Nothing Then Queue = LogZALLEDORBatchQueue  'default queue
		Dim ProcessingVariable As Boolean
		' Any queue other than the two module queues leaves ProcessingVariable False, so its
		' entries are always added directly.
		If Queue Is LogZALLEDORBatchQueue Then ProcessingVariable = LogZALLEDORBatchProcessing
		If Queue Is LogZALLEDORBatchQueue2 Then ProcessingVariable = LogZALLEDORBatchProcessing2

		'If it's the first time logging an event, we must Not add an event to the queue and log it from the same thread.
		'Otherwise we lock the queue for longer than necessary and Querying the DB for DefaultValueBug may Throw exceptions.
		If ProcessingVariable Then
			' While the matching queue is being processed, its lock is held for the whole database
			' write. The add is therefore handed to a thread-pool item that waits for the lock,
			' and this call returns at once. The item enters the queue after the current run
			' releases the lock, so it goes out with the next batch.
			Dim c As New LogZALLEDORBatchThreadClass
			c.LogZALLEDORStructItem = params
			c.Queue = Queue
			ThreadPool.QueueUserWorkItem(AddressOf LogZALLEDORBatchThread, c)
		Else
			SyncLock Queue
				Queue.Add(params)
			End SyncLock
		End If

	End Sub

	''' <summary>
	''' Carries one event and its target queue to LogZALLEDORBatchThread through the single Object
	''' argument of QueueUserWorkItem.
	''' </summary>
	Public Class LogZALLEDORBatchThreadClass
		Public LogZALLEDORStructItem As LogZALLEDORStruct
		Public Queue As List(Of LogZALLEDORStruct)
	End Class

	''' <summary>
	''' Blocks on the queue lock until any running LogZALLEDORBatchProcess finishes, then appends. A
	''' missing queue falls back to the default one.
	''' </summary>
	Public Sub LogZALLEDORBatchThread(ByVal item As LogZALLEDORBatchThreadClass)
		If item.Queue Is Nothing Then item.Queue = LogZALLEDORBatchQueue
		SyncLock item.Queue
			item.Queue.Add(item.LogZALLEDORStructItem)
		End SyncLock
	End Sub

	''' <summary>
	''' Drains a queue into TxnImportTable in the import database, using as few INSERT ... SELECT
	''' ... UNION ALL statements as fit in about 30000 characters each. An empty queue returns
	''' before any connection is made. On success the queue is cleared; on an exception only a debug
	''' line is written and the entries stay queued for the next call.
	''' </summary>
	Public Sub LogZALLEDORBatchProcess(ByVal ZALLEDORServer As String, Optional ByVal Queue As List(Of LogZALLEDORStruct) = Nothing)

		If Queue Is Nothing Then Queue = LogZALLEDORBatchQueue  'default queue

		' The lock is held for the whole database write. LogZALLEDORBatch checks the processing flags
		' so its callers are not held up waiting here.
		SyncLock Queue
			' Return inside SyncLock releases the lock, and the processing flag has not been set
			' yet, so nothing needs resetting.
			If Queue.Count = 0 Then Return

			If Queue Is LogZALLEDORBatchQueue Then LogZALLEDORBatchProcessing = True
			If Queue Is LogZALLEDORBatchQueue2 Then LogZALLEDORBatchProcessing2 = True

			Try
				Using Cn As New SqlConnection(GetCnString(ZALLEDORServer, "multimaximport"))
					Cn.Open()

					Using Cmd As New SqlCommand("", Cn)

						'===============================================================================================================================================
						'Do a one time query of SMS version and presence of various columns and values in TxnImportTable
						'this is done for compatibility reasons and also to take advantage of undocumented changes to the database structure and procedures
						If LogZALLEDORAutoBugWorkaroundsChecked = False Then

							'see if the TxnImportTable has a CompanyID column on Global databases. We want it to because it enables loading to a specific company. Prior to 7.0.1.21 the column didn't exist.
							Cmd.CommandText = "select COLUMN_NAME, COLUMN_DEFAULT from INFORMATION_SCHEMA.COLUMNS where TABLE_NAME = 'TxnImportTable'"
							' Each known optional column turns its flag on. A column absent from
							' the schema leaves its flag at False.
							Using Rdr As SqlDataReader = Cmd.ExecuteReader
								Do While Rdr.Read
									Select Case Rdr("COLUMN_NAME").ToString
										Case "CompanyID"
											LogZALLEDORTxnImportTableHasCompanyID = True
											' Records whether CompanyID has a database default;
											' DBNull in COLUMN_DEFAULT means it has none.
											LogZALLEDORTxnImportTableHasCompanyIDDefaultValue = Not (TypeOf Rdr("COLUMN_DEFAULT") Is DBNull)
										Case "DeviceID"
											LogZALLEDORTxnImportTableHasDeviceID = True
										Case "DeviceType"
											LogZALLEDORTxnImportTableHasDeviceType = True
										Case "ResponseMnemonic"
											LogZALLEDORTxnImportTableHasResponseMnemonic = True
										Case "CardNumber"
											LogZALLEDORTxnImportTableHasCardNumber = True
										Case "CustomerCode"
											LogZALLEDORTxnImportTableHasCustomerCode = True
									End Select
								Loop
							End Using
							' GetSMSVersion opens its own connection while Cn stays open, and its
							' result feeds the padding decision below.
							LogAMAGSMSVersion = GetSMSVersion(ZALLEDORServer)
							' Set only after the probe and the version read both succeed. If
							' either throws, the next call probes again.
							LogZALLEDORAutoBugWorkaroundsChecked = True
						End If

						Dim SQLList As New List(Of String)
						Dim sb As New StringBuilder, sb2 As New StringBuilder

						'all ZALLEDOR databases have hCompanyID bug in AMAGDATETIME function by default because of incorrect default value for TimeZoneOffset parameter.
						'The bug was still reproducible in test db running SMS 7.1.2.30 (SP4).
						Dim HCompanyIDBug As Boolean = True
						If LogAMAGSMSVersion IsNot Nothing Then
							HCompanyIDBug = LogAMAGSMSVersion < New Version(7, 0, 1)
							If HCompanyIDBug Then HCompanyIDBug = LogAMAGSMSVersion < New Version(7, 0, 0, 120702)
						End If

						' params is a copy of each queue entry because LogZALLEDORStruct is a
						' structure. The padding below never changes what is held in the queue.
						For Each params As LogZALLEDORStruct In Queue
							' A new statement starts whenever sb is empty: on the first row and
							' right after a full statement was saved. The column list always
							' matches the values appended below because both follow the same
							' flags.
							If sb.Length = 0 Then
								sb.Append("insert into TxnImportTable (TxnDateTime, WhatField, WhereField, FirstName, LastName, TimeZone, ")
								sb.Append("AlarmColour, AlarmPriority, Alarm")
								If LogZALLEDORTxnImportTableHasCompanyID Then sb.Append(", CompanyID")
								If LogZALLEDORTxnImportTableHasDeviceID Then sb.Append(", DeviceID")
								If LogZALLEDORTxnImportTableHasDeviceType Then sb.Append(", DeviceType")
								If LogZALLEDORTxnImportTableHasResponseMnemonic Then sb.Append(", ResponseMnemonic")
								If LogZALLEDORTxnImportTableHasCardNumber Then sb.Append(", CardNumber")
								If LogZALLEDORTxnImportTableHasCustomerCode Then sb.Append(", CustomerCode")
								sb.Append(")")
							End If

							'ZALLEDOR SMS 7.0.0.120702 loaded via HSE and earler via HAL truncates these fields if they are longer than limit. version 7.1.2.30 with HCompanyID bug has the pre-120702 code.
							If HCompanyIDBug Then
								' Padding to the full widths of 200 and 40 goes only into the
								' copy, so the queued entry, and any later retry, keeps the
								' unpadded text.
								params.What = params.What.PadRight(200, " "c)
								params.Where = params.Where.PadRight(200, " "c)
								params.FirstName = params.FirstName.PadRight(40, " "c)
								params.LastName = params.LastName.PadRight(40, " "c)
							End If

							'it's possible a union block can be longer than the limit below and it'll throw an exception. but we'll ignore that case.
							'the encodings are required if port 80 is used. if port 80 is not used there's no harm in encoding the data.
							sb2.Append(" SELECT ")
							' Custom format with a literal T, independent of the current culture,
							' unlike the default ToString used by LogZALLEDORThread.
							sb2.Append("'" & params.When.ToString("yyyy-MM-ddTHH:mm:ss") & "'")
							sb2.Append(", '" & EscapeSQL(params.What) & "'")
							sb2.Append(", '" & EscapeSQL(params.Where) & "'")
							sb2.Append(", '" & EscapeSQL(params.FirstName) & "'")
							sb2.Append(", '" & EscapeSQL(params.LastName) & "'")
							sb2.Append(",''")
							sb2.Append(", " & Common.ColorToBGR(params.AlarmColor))
							sb2.Append(", " & params.AlarmPriority)
							' Alarm becomes 1 or 0, since CInt(True) is -1 in Visual Basic.
							sb2.Append(", " & Math.Abs(CInt(params.Alarm)))
							If LogZALLEDORTxnImportTableHasCompanyID Then sb2.Append(", " & params.CompanyID)
							If LogZALLEDORTxnImportTableHasDeviceID Then sb2.Append(", " & params.DeviceID)
							If LogZALLEDORTxnImportTableHasDeviceType Then sb2.Append(", " & params.DeviceType)
							If LogZALLEDORTxnImportTableHasResponseMnemonic Then sb2.Append(", " & params.ResponseMnemonic)
							If LogZALLEDORTxnImportTableHasCardNumber Then sb2.Append(", " & params.CardNumber)
							If LogZALLEDORTxnImportTableHasCustomerCode Then sb2.Append(", " & params.CustomerCode)

							' Every row ends in UNION ALL; the trailing one is cut off when the
							' statement is closed.
							sb2.Append(" UNION ALL")

							' If adding this row would pass 30000 characters, the statement so far
							' is closed and saved without the row, and sb2 keeps the row. On the
							' next iteration a fresh header is written and the next row is
							' appended after the held one in sb2, so no row is lost. Example: with
							' 29950 characters in sb and a 120-character row, 30070 exceeds the
							' limit, so the statement is saved and the row carries over.
							If sb.Length + sb2.Length > 30000 Then
								sb = sb.Remove(sb.Length - "UNION ALL".Length, "UNION ALL".Length)
								SQLList.Add(sb.ToString)
								sb = New StringBuilder
							Else
								sb.Append(sb2.ToString)
								sb2 = New StringBuilder
							End If
						Next

						' A last row that did not fit the previous statement still waits in sb2.
						If sb.Length = 0 AndAlso sb2.Length > 0 Then sb.Append(SQLList.Last.Substring(0, SQLList.Last.IndexOf(" SELECT "))).Append(sb2.ToString)
						' A non-zero length counts as True. When the last row overflowed, the line
						' above rebuilt the header from the text before the first " SELECT " of
						' the last saved statement, so this block also closes that final one-row
						' statement.
						If sb.Length Then
							sb = sb.Remove(sb.Length - "UNION ALL".Length, "UNION ALL".Length)
							SQLList.Add(sb.ToString)
							sb = New StringBuilder
						End If

						' Statements run one after another on the same command. When there are
						' several, a 250 ms pause follows each one.
						For Each s As String In SQLList
							Debug.WriteLine(sb)
							Cmd.CommandText = s
							Cmd.ExecuteNonQuery()
							If SQLList.Count > 1 Then Threading.Thread.Sleep(250)
						Next

						' Reached only if every statement ran. An exception skips it, so entries
						' already written by earlier statements stay queued as well.
						Queue.Clear()

					End Using

				End Using

			Catch ex As Exception
				Debug.WriteLine("ERROR: LogZALLEDORBatchProcess: " & ex.Message)

			End Try

			' Flags are reset after the Try, whether or not it failed, and before the lock is
			' released.
			If Queue Is LogZALLEDORBatchQueue Then LogZALLEDORBatchProcessing = False
			If Queue Is LogZALLEDORBatchQueue2 Then LogZALLEDORBatchProcessing2 = False

		End SyncLock

	End Sub

	''' <summary>
	''' Makes sure each name in AlarmCategories whose value is 0 exists in IntegratedModulesTable,
	''' then replaces the caller's dictionary with the database's name-to-DriverID map. Names with a
	''' non-zero value are never inserted, so afterwards the dictionary holds only names the table
	''' has. If anything throws, the dictionary is left as it was passed in.
	''' </summary>
	Public Sub LogZALLEDORCreateAlarmCategories(ByVal ZALLEDORServer As String, ByRef AlarmCategories As Dictionary(Of String, Integer))
		Dim Cn As SqlConnection, Cmd As SqlCommand, Rdr As SqlDataReader
		Try
			Cn = New SqlConnection(GetCnString(ZALLEDORServer, , , , , , 120))
			Cn.Open()
			Cmd = New SqlCommand("", Cn)

			'third party modules that have been created
			Dim ZALLEDORAlarmCategories As New Dictionary(Of String, Integer)
			Cmd.CommandText = "select DriverID, DriverName from IntegratedModulesTable"
			Rdr = Cmd.ExecuteReader
			Do While Rdr.Read
				' If DriverName repeats, the last DriverID read for it wins.
				ZALLEDORAlarmCategories(CStr(Rdr("DriverName"))) = CInt(Rdr("DriverID"))
			Loop
			Rdr.Close()

			'create third party modules as required
			Dim ClonedAlarmCategories As Dictionary(Of String, Integer) = Common.CloneDictionary(AlarmCategories)
			For Each kvp As KeyValuePair(Of String, Integer) In ClonedAlarmCategories
				If kvp.Value = 0 Then
					If Not ZALLEDORAlarmCategories.ContainsKey(kvp.Key) Then
						' New IDs start at 300 and take the lowest value not already used as a
						' DriverID; for example, with 300 and 301 taken, the new module gets 302.
						' The same number is written as DriverType.
						Dim z As Integer = 300
						Do While ZALLEDORAlarmCategories.ContainsValue(z)
							z += 1
						Loop
						Cmd.CommandText = "insert into IntegratedModulesTable (DriverID,DriverType,DriverName," & _
							"AllowReport,AllowReportDefault,RegionID) values (" & _
							z & "," & z & ",@DriverName," & 1 & "," & 1 & "," & 0 & ")"
						Cmd.Parameters.Clear()
						' The name goes in as a parameter. Parameters.Clear leaves each insert
						' with only this one parameter.
						Cmd.Parameters.AddWithValue("@DriverName", kvp.Key)
						Cmd.ExecuteNonQuery()
						ZALLEDORAlarmCategories(kvp.Key) = z
					End If
				End If
			Next
			AlarmCategories = ZALLEDORAlarmCategories

		Catch ex As Exception

		Finally
			Cn.Close()

		End Try

	End Sub
#End Region

#Region "GetThreatLevel"
	''' <summary>
	''' Holds a threat level's name, number and colour, plus a fixed readable colour from
	''' ThreatLevelColorsReadable and that colour's ARGB integer.
	''' </summary>
	Public Class ThreatLevelClass
		Public Name As String
		Public ThreatLevel As Integer
		Public Color As Color
		Public ColorReadable As Color
		Public ColorReadableInt As Integer

		Public Sub New()
		End Sub

		''' <summary>
		''' Throws KeyNotFoundException for a level outside 1 to 5, because
		''' ThreatLevelColorsReadable has only those keys.
		''' </summary>
		Public Sub New(ByVal Name_ As String, ByVal ThreatLevel_ As Integer, ByVal Color_ As Color)
			Name = Name_
			ThreatLevel = ThreatLevel_
			Color = Color_
			ColorReadable = ThreatLevelColorsReadable(ThreatLevel_)
			ColorReadableInt = ColorReadable.ToArgb
		End Sub
	End Class
#End Region

#Region "GetCardStatus"
	''' <summary>
	''' Chooses one status in fixed priority: Stop (inactive with stop badge), Card_Lost (inactive
	''' and lost), Card_Expired (Now past InactiveDateTime), Pending (Now before ActiveDateTime),
	''' Inactive, then Active. Each later test runs only while rm is still Unknown, and the last two
	''' tests cover both values of Inactive, so Unknown is never returned. Times are compared with
	''' Now, not with any date passed in by a caller.
	''' </summary>
	Function GetCardStatus(ByVal IndividualForcedInactive As Boolean, ByVal Inactive As Boolean, ByVal StopBadge As Boolean, ByVal Lost As Boolean, ByVal InactiveDateTime As Date, ByVal ActiveDateTime As Date) As ResponseMnemonics

		' From here on, a forced-inactive card is treated exactly like an inactive one.
		If IndividualForcedInactive Then Inactive = True
		Dim rm As ResponseMnemonics
		If Inactive AndAlso StopBadge Then rm = ResponseMnemonics.Stop
		If rm = ResponseMnemonics.Unknown AndAlso Inactive Then
			If Lost Then rm = ResponseMnemonics.Card_Lost
		End If
		If rm = ResponseMnemonics.Unknown Then
			' Example: an active card whose InactiveDateTime is already past returns Card_Expired,
			' not Active.
			If Now > InactiveDateTime Then
				rm = ResponseMnemonics.Card_Expired
			End If
		End If
		If rm = ResponseMnemonics.Unknown Then
			If Now < ActiveDateTime Then
				rm = ResponseMnemonics.Pending
			End If
		End If
		If rm = ResponseMnemonics.Unknown Then
			If Inactive Then rm = ResponseMnemonics.Inactive
		End If
		If rm = ResponseMnemonics.Unknown Then
			If Not Inactive Then rm = ResponseMnemonics.Active
		End If

		Return rm

	End Function
#End Region

#Region "DoesCardHaveAccess"
	''' <summary>
	''' Decides whether a card (CardID) or a badge format (CardID 0, with ResponseMnemonic as its
	''' status) may use ReaderID at Date_. The steps are: card status from CardInfoTable; demotion
	''' to Inactive by threat level; the reader assignment query; the IsValid or threat-window test;
	''' and finally the time-period check. With ReaderID 0, only the status is returned. Cn is
	''' opened once and closed before each Return.
	''' </summary>
	Public Function DoesCardHaveAccess(ByVal Server As String, ByVal CardID As Integer, ByVal ReaderID As Integer, ByVal Date_ As Date, Optional ByVal BadgeFormatID As Integer = 0, Optional ByVal ResponseMnemonic As ResponseMnemonics = ResponseMnemonics.Unknown, Optional ByVal ThreatLevel As Integer = 0, Optional ByVal CardInfoID As Integer = 0, Optional ByVal DeactivateAtThreatLevel As Integer = 0, Optional ByRef InactiveDueToThreatLevel As Boolean = False, Optional ByVal SkipTimeCodeCheck As Boolean = False, Optional ByVal LogicalAccessCodeNames As List(Of String) = Nothing) As ResponseMnemonics

		Dim Cn As New SqlConnection(GetCnString(Server))
		Dim Cmd As New SqlCommand("", Cn)
		Dim Rdr As SqlDataReader

		Dim TimeCodeSQL As String = "SELECT        TimePeriodUsedTable.DayOfWeek, TimePeriodXRTable.StartTime, TimePeriodXRTable.StopTime " & _
			"FROM            TimePeriodUsedTable INNER JOIN TimePeriodXRTable ON TimePeriodUsedTable.TimePeriodID = TimePeriodXRTable.TimePeriodID " & _
			"WHERE     (TimePeriodUsedTable.TimeCodeID = %TimeCodeID%)"

		' @@ReaderID and @@CardID are placeholders replaced with numbers by string Replace before
		' execution. The four UNION branches cover direct reader grants, reader-group grants,
		' access-group readers and access-group reader groups.
		Dim CardSQL As String = "DECLARE @ReaderID INT DECLARE @CardID INT  SET @ReaderID = @@ReaderID SET @CardID = @@CardID  " & _
			"SELECT " & vbTab & "CardHolderReaderXrTable.TimeCodeID " & vbTab & ",CardHolderAccessXrTable.IsValid FROM CardHolderAccessXrTable INNER JOIN CardHolderReaderXrTable ON CardHolderAccessXrTable.CardHolderAccessXrID = CardHolderReaderXrTable.CardHolderAccessXrID INNER JOIN ReaderTable ON CardHolderReaderXrTable.ReaderID = ReaderTable.ReaderID INNER JOIN CardInfoTable ON CardHolderAccessXrTable.CardID = CardInfoTable.CardID WHERE (ReaderTable.ReaderID = @ReaderID) " & vbTab & "AND (CardInfoTable.CardID = @CardID)  UNION  " & _
			"SELECT " & vbTab & "CardHolderReaderGroupXrTable.TimeCodeID " & vbTab & ",CardHolderAccessXrTable.IsValid FROM ReaderGroupXrTable INNER JOIN ReaderTable ON ReaderGroupXrTable.ReaderID = ReaderTable.ReaderID INNER JOIN CardHolderAccessXrTable INNER JOIN CardHolderReaderGroupXrTable ON CardHolderAccessXrTable.CardHolderAccessXrID = CardHolderReaderGroupXrTable.CardHolderAccessXrID INNER JOIN CardInfoTable ON CardHolderAccessXrTable.CardID = CardInfoTable.CardID ON ReaderGroupXrTable.ReaderGroupID = CardHolderReaderGroupXrTable.ReaderGroupID WHERE (ReaderTable.ReaderID = @ReaderID) " & vbTab & "AND (CardInfoTable.CardID = @CardID)  UNION  " & _
			"SELECT " & vbTab & "AccessGroupReaderXrTable.TimeCodeID " & vbTab & ",CardHolderAccessXrTable.IsValid FROM CardHolderAccessXrTable INNER JOIN CardHolderAccessGroupXrTable ON CardHolderAccessXrTable.CardHolderAccessXrID = CardHolderAccessGroupXrTable.CardHolderAccessXrID INNER JOIN CardInfoTable ON CardHolderAccessXrTable.CardID = CardInfoTable.CardID INNER JOIN ReaderTable INNER JOIN AccessGroupReaderXrTable ON ReaderTable.ReaderID = AccessGroupReaderXrTable.ReaderID ON CardHolderAccessGroupXrTable.AccessGroupID = AccessGroupReaderXrTable.AccessGroupID WHERE (ReaderTable.ReaderID = @ReaderID) " & vbTab & "AND (CardInfoTable.CardID = @CardID)  UNION  " & _
			"SELECT " & vbTab & "AccessGroupReaderGroupXrTable.TimeCodeID " & vbTab & ",CardHolderAccessXrTable.IsValid FROM ReaderTable INNER JOIN ReaderGroupXrTable ON ReaderTable.ReaderID = ReaderGroupXrTable.ReaderID INNER JOIN CardHolderAccessXrTable INNER JOIN CardHolderAccessGroupXrTable ON CardHolderAccessXrTable.CardHolderAccessXrID = CardHolderAccessGroupXrTable.CardHolderAccessXrID INNER JOIN CardInfoTable ON CardHolderAccessXrTable.CardID = CardInfoTable.CardID INNER JOIN AccessGroupReaderGroupXrTable ON CardHolderAccessGroupXrTable.AccessGroupID = AccessGroupReaderGroupXrTable.AccessGroupID ON ReaderGroupXrTable.ReaderGroupID = AccessGroupReaderGroupXrTable.ReaderGroupID WHERE (ReaderTable.ReaderID = @ReaderID) " & vbTab & "AND (CardInfoTable.CardID = @CardID) "

		' Same four grant paths for a badge format. Each branch also returns the threat-level
		' window (ActivateAtThreatLevel, DeactivateAtThreatLevel) along with the time code.
		Dim BadgeSQL As String = "DECLARE @ReaderID INT DECLARE @BadgeFormatID INT  SET @ReaderID = @@ReaderID SET @BadgeFormatID = @@BadgeFormatID  " & _
			"SELECT BadgeAccessXrTable.IsEnabled, BadgeAccessXrTable.IsValid, BadgeAccessXrTable.ActivateAtThreatLevel, BadgeAccessXrTable.DeactivateAtThreatLevel,  BadgeReaderXrTable.TimeCodeID FROM BadgeAccessXrTable INNER JOIN BadgeReaderXrTable ON BadgeAccessXrTable.BadgeAccessXrID = BadgeReaderXrTable.BadgeAccessXrID INNER JOIN ReaderTable ON BadgeReaderXrTable.ReaderID = ReaderTable.ReaderID INNER JOIN BadgeFormatTable ON BadgeAccessXrTable.BadgeFormatID = BadgeFormatTable.BadgeFormatID WHERE (ReaderTable.ReaderID = @ReaderID) " & vbTab & "AND (BadgeFormatTable.BadgeFormatID = @BadgeFormatID)  UNION  " & _
			"SELECT BadgeAccessXrTable.IsEnabled, BadgeAccessXrTable.IsValid, BadgeAccessXrTable.ActivateAtThreatLevel, BadgeAccessXrTable.DeactivateAtThreatLevel,  BadgeReaderGroupXrTable.TimeCodeID FROM ReaderGroupXrTable INNER JOIN ReaderTable ON ReaderGroupXrTable.ReaderID = ReaderTable.ReaderID INNER JOIN BadgeAccessXrTable INNER JOIN BadgeReaderGroupXrTable ON BadgeAccessXrTable.BadgeAccessXrID = BadgeReaderGroupXrTable.BadgeAccessXrID INNER JOIN BadgeFormatTable ON BadgeAccessXrTable.BadgeFormatID = BadgeFormatTable.BadgeFormatID ON ReaderGroupXrTable.ReaderGroupID = BadgeReaderGroupXrTable.ReaderGroupID WHERE (ReaderTable.ReaderID = @ReaderID) " & vbTab & "AND (BadgeFormatTable.BadgeFormatID = @BadgeFormatID)  UNION  " & _
			"SELECT BadgeAccessXrTable.IsEnabled, BadgeAccessXrTable.IsValid, BadgeAccessXrTable.ActivateAtThreatLevel, BadgeAccessXrTable.DeactivateAtThreatLevel, AccessGroupReaderXrTable.TimeCodeID FROM BadgeAccessXrTable INNER JOIN BadgeAccessGroupXrTable ON BadgeAccessXrTable.BadgeAccessXrID = BadgeAccessGroupXrTable.BadgeAccessXrID INNER JOIN BadgeFormatTable ON BadgeAccessXrTable.BadgeFormatID = BadgeFormatTable.BadgeFormatID INNER JOIN ReaderTable INNER JOIN AccessGroupReaderXrTable ON ReaderTable.ReaderID = AccessGroupReaderXrTable.ReaderID ON BadgeAccessGroupXrTable.AccessGroupID = AccessGroupReaderXrTable.AccessGroupID WHERE (ReaderTable.ReaderID = @ReaderID) " & vbTab & "AND (BadgeFormatTable.BadgeFormatID = @BadgeFormatID)  UNION  " & _
			"SELECT BadgeAccessXrTable.IsEnabled, BadgeAccessXrTable.IsValid, BadgeAccessXrTable.ActivateAtThreatLevel, BadgeAccessXrTable.DeactivateAtThreatLevel, " & vbTab & "AccessGroupReaderGroupXrTable.TimeCodeID FROM ReaderTable INNER JOIN ReaderGroupXrTable ON ReaderTable.ReaderID = ReaderGroupXrTable.ReaderID INNER JOIN BadgeAccessXrTable INNER JOIN BadgeAccessGroupXrTable ON BadgeAccessXrTable.BadgeAccessXrID = BadgeAccessGroupXrTable.BadgeAccessXrID INNER JOIN BadgeFormatTable ON BadgeAccessXrTable.BadgeFormatID = BadgeFormatTable.BadgeFormatID INNER JOIN AccessGroupReaderGroupXrTable ON BadgeAccessGroupXrTable.AccessGroupID = AccessGroupReaderGroupXrTable.AccessGroupID ON ReaderGroupXrTable.ReaderGroupID = AccessGroupReaderGroupXrTable.ReaderGroupID WHERE (ReaderTable.ReaderID = @ReaderID) " & vbTab & "AND (BadgeFormatTable.BadgeFormatID = @BadgeFormatID)"

		' Matches named access groups, directly or through reader groups. @@AccessGroupNames is
		' replaced by a quoted, comma-separated list.
		Dim LogicalSQL As String = "SELECT        AccessGroupReaderXrTable.ReaderID, AccessGroupTable.AccessGroupName, AccessGroupReaderXrTable.TimeCodeID " & _
			"FROM            AccessGroupTable INNER JOIN                          AccessGroupReaderXrTable ON AccessGroupTable.AccessGroupID = AccessGroupReaderXrTable.AccessGroupID " & _
			"Where AccessGroupName in (@@AccessGroupNames) and ReaderID = @@ReaderID  union  " & _
			"SELECT        ReaderGroupXrTable.ReaderID, AccessGroupTable.AccessGroupName, AccessGroupReaderGroupXrTable.TimeCodeID " & _
			"FROM            AccessGroupTable INNER JOIN                          AccessGroupReaderGroupXrTable ON AccessGroupTable.AccessGroupID = AccessGroupReaderGroupXrTable.AccessGroupID " & _
			"INNER JOIN                          ReaderGroupXrTable ON AccessGroupReaderGroupXrTable.ReaderGroupID = ReaderGroupXrTable.ReaderGroupID  " & _
			"Where AccessGroupName in (@@AccessGroupNames) and ReaderID = @@ReaderID"

		Cn.Open()

		Dim rm As ResponseMnemonics
		If CardID <> 0 Then
			' CardInfoID 0 means look it up. ExecuteScalar returns Nothing when the card has no
			' row, and CInt(Nothing) is 0. Unless a CardInfoTable row with ID 0 exists, the next
			' query then finds nothing and the result is Unknown_Card.
			If CardInfoID = 0 Then
				Cmd.CommandText = "select CardInfoID from CardInfoTable where CardID = " & CardID
				CardInfoID = CInt(Cmd.ExecuteScalar())
			End If
			Cmd.CommandText = "select InactiveDateTime, Inactive, ForcedInactive, Lost, ActiveDateTime, StopBadge, IndividualForcedInactive from CardInfoTable where CardInfoID = " & CardInfoID
			Rdr = Cmd.ExecuteReader
			If Rdr.Read Then
				rm = GetCardStatus(CBool(Rdr("IndividualForcedInactive")), CBool(Rdr("Inactive")), CBool(Rdr("StopBadge")), CBool(Rdr("Lost")),
					CDate(Rdr("InactiveDateTime")), CDate(Rdr("ActiveDateTime")))
			Else
				rm = ResponseMnemonics.Unknown_Card
			End If
			' An already Inactive card is marked inactive due to threat level only when neither
			' forced-inactive column is set. rm is tested first, so Rdr is never read after a
			' failed Read.
			If rm = ResponseMnemonics.Inactive AndAlso ThreatLevel <> 0 AndAlso DeactivateAtThreatLevel <> 0 AndAlso ThreatLevel >= DeactivateAtThreatLevel AndAlso
					Rdr("ForcedInactive") = 0 AndAlso Rdr("IndividualForcedInactive") = 0 Then
				InactiveDueToThreatLevel = True
			End If
			Rdr.Close()
		Else
			' For a badge format, the caller supplies the status directly.
			rm = ResponseMnemonic
		End If

		' Example: ThreatLevel 4 with DeactivateAtThreatLevel 3 turns Active into Inactive. A
		' value of 0 in either parameter disables this rule.
		If rm = ResponseMnemonics.Active AndAlso ThreatLevel <> 0 AndAlso DeactivateAtThreatLevel <> 0 Then
			If ThreatLevel >= DeactivateAtThreatLevel Then
				rm = ResponseMnemonics.Inactive
				InactiveDueToThreatLevel = True
			End If
		End If

		If rm = ResponseMnemonics.Active AndAlso ReaderID <> 0 Then
			If LogicalAccessCodeNames Is Nothing Then
				If CardID <> 0 Then
					Cmd.CommandText = CardSQL
					Cmd.CommandText = Cmd.CommandText.Replace("@@CardID", CStr(CardID))
				Else
					Cmd.CommandText = BadgeSQL
					Cmd.CommandText = Cmd.CommandText.Replace("@@BadgeFormatID", CStr(BadgeFormatID))
				End If
			Else
				' An empty list of names cannot match any group, so access is refused without a
				' query.
				If LogicalAccessCodeNames.Count = 0 Then Cn.Close() : Return ResponseMnemonics.At_Wrong_Door
				Cmd.CommandText = LogicalSQL
				Dim EscapedNames As New List(Of String)
				For Each AccessCodeName As String In LogicalAccessCodeNames
					EscapedNames.Add(EscapeSQL(AccessCodeName))
				Next
				' Each name is escaped before Common.ListToString joins them into the SQL text.
				Cmd.CommandText = Cmd.CommandText.Replace("@@AccessGroupNames", Common.ListToString(EscapedNames, "'", ","))
			End If
			Cmd.CommandText = Cmd.CommandText.Replace("@@ReaderID", CStr(ReaderID))
			Rdr = Cmd.ExecuteReader

			' Only the first matching assignment row is examined, even if several grant paths
			' match.
			If Not Rdr.Read Then
				rm = ResponseMnemonics.At_Wrong_Door
			Else
				Dim IsValid As Boolean = True
				' Logical-name rows carry no validity or threat columns, so a matching row alone
				' keeps IsValid True.
				If LogicalAccessCodeNames Is Nothing Then
					If CardID <> 0 Then
						IsValid = CBool(Rdr("IsValid"))
					Else
						' A badge row is valid when ThreatLevel is at least ActivateAtThreatLevel
						' and, unless DeactivateAtThreatLevel is 0, below it. Example: a window of
						' 2 to 4 accepts levels 2 and 3 but not 4.
						IsValid = ThreatLevel >= Rdr("ActivateAtThreatLevel")
						If IsValid AndAlso Rdr("DeactivateAtThreatLevel") <> 0 Then IsValid = ThreatLevel < Rdr("DeactivateAtThreatLevel")
					End If
				End If

				If IsValid Then
					If SkipTimeCodeCheck Then
						rm = ResponseMnemonics.Granted_Access
					Else
						' Access is refused as At_Wrong_Time unless a period below matches the
						' weekday and the minute.
						rm = ResponseMnemonics.At_Wrong_Time
						' A second connection is used because Rdr is still open on Cn while the
						' time periods are read.
						Using TimeCn As New SqlConnection(GetCnString(Server))
							TimeCn.Open()
							Using TimeCmd As New SqlCommand(TimeCodeSQL, TimeCn)
								' The time code comes from the first matching row. Date_ is turned
								' into minutes since midnight and compared inclusively with
								' StartTime and StopTime. Example: 08:30 is 510, so a period of
								' 480 to 1020 on the same weekday grants access.
								TimeCmd.CommandText = TimeCmd.CommandText.Replace("%TimeCodeID%", CStr(Rdr("TimeCodeID")))
								Using TimeRdr As SqlDataReader = TimeCmd.ExecuteReader()
									Do While TimeRdr.Read
										If TranslateSMSDOWToNET(CInt(TimeRdr("DayOfWeek"))) = Date_.DayOfWeek Then
											If Date_.Hour * 60 + Date_.Minute >= TimeRdr("StartTime") AndAlso Date_.Hour * 60 + Date_.Minute <= TimeRdr("StopTime") Then
												rm = ResponseMnemonics.Granted_Access
												Exit Do
											End If
										End If
									Loop
								End Using
							End Using
						End Using
					End If
				Else
					rm = ResponseMnemonics.At_Wrong_Door
				End If
			End If
			Rdr.Close()
		End If

		Cn.Close()
		Return rm

	End Function

	''' <summary>
	''' Maps the database day numbering, 0 for Monday to 6 for Sunday, to .NET DayOfWeek. Any other
	''' number gives -1, which never equals a real DayOfWeek.
	''' </summary>
	Public Function TranslateSMSDOWToNET(ByVal DOW As Integer) As DayOfWeek
		Select Case DOW
			Case 0
				Return DayOfWeek.Monday
			Case 1
				Return DayOfWeek.Tuesday
			Case 2
				Return DayOfWeek.Wednesday
			Case 3
				Return DayOfWeek.Thursday
			Case 4
				Return DayOfWeek.Friday
			Case 5
				Return DayOfWeek.Saturday
			Case 6
				Return DayOfWeek.Sunday
			Case Else
				Return CType(-1, DayOfWeek)
		End Select
	End Function

	''' <summary>
	''' Fills ThreatLevels from ThreatConditionTable, replacing entries with the same level and
	''' keeping any others. The stored colour is converted from BGR by Common.BGRToColor.
	''' </summary>
	Public Sub GetThreatLevels(ByVal Server As String)

		Dim cn As New SqlConnection(GetCnString(Server))
		Dim cmd As New SqlCommand("select * from ThreatConditionTable", cn)
		cn.Open()

		Dim Rdr As SqlDataReader = cmd.ExecuteReader
		Do While Rdr.Read()
			ThreatLevels(CInt(Rdr("ThreatLevel"))) = New ThreatLevelClass(CStr(Rdr("Name")), CInt(Rdr("ThreatLevel")),
				Common.BGRToColor(CInt(Rdr("Colour"))))
		Loop

		Rdr.Close()
		cn.Close()

	End Sub

	''' <summary>
	''' Returns the current system threat level as a ThreatLevelClass, or Nothing if
	''' GeneralInformationTable has no row. Once GetThreatLevels has filled ThreatLevels, the level
	''' must be one of its keys. Otherwise a default entry named "Threat Level n" with the readable
	''' colour is built.
	''' </summary>
	Function GetThreatLevel(ByVal Server As String) As ThreatLevelClass

		Dim cn As New SqlConnection(GetCnString(Server))
		Dim cmd As New SqlCommand("select ThreatLevel from GeneralInformationTable", cn)
		cn.Open()

		Dim ThreatLevel As ThreatLevelClass
		Dim Rdr As SqlDataReader = cmd.ExecuteReader
		If Rdr.Read Then
			Dim ThreatLevelInt As Integer = CInt(Rdr("ThreatLevel"))
			If ThreatLevels.Count <> 0 Then
				ThreatLevel = ThreatLevels(ThreatLevelInt)
			Else
				ThreatLevel = New ThreatLevelClass("Threat Level " & ThreatLevelInt, ThreatLevelInt, ThreatLevelColorsReadable(ThreatLevelInt))
			End If
		End If

		Rdr.Close()
		cn.Close()
		Return ThreatLevel

	End Function

	''' <summary>
	''' Loads the visitor, advance/retard and multiple-card preferences, the ARN prefix and the PIN
	''' length into module fields. The reader is disposed before the ExecuteScalar calls, so the
	''' same connection can run them.
	''' </summary>
	Public Sub GetSymmetryPreferences(ByVal Server As String)

		Using CN As New SqlConnection(GetCnString(Server))

			Using CMD As New SqlCommand("select VisitorMaximumNoOfDaysEnabled, VisitorMaximumNoOfDays, AdvanceRetardCheck, ShowMultipleCards from PreferencesTable", CN)
				CN.Open()
				Using Rdr As SqlDataReader = CMD.ExecuteReader()

					If Rdr.Read = True Then
						VisitorMaxDaysEnabled = CBool(Rdr("VisitorMaximumNoOfDaysEnabled"))
						VisitorMaxDays = CInt(Rdr("VisitorMaximumNoOfDays"))
						AdvanceRetardCheck = CBool(Rdr("AdvanceRetardCheck"))
						ShowMultipleCards = CBool(Rdr("ShowMultipleCards"))
					End If

				End Using

				CMD.CommandText = "select SSNDigits from SystemAttributeTable"
				' Replaces the 888 default with SystemAttributeTable.SSNDigits.
				ARNPrefix = CInt(CMD.ExecuteScalar)

				CMD.CommandText = "select ItemState from PreferencesPropBagTable where ItemType = 'PINCodeLength'"
				' ExecuteScalar gives Nothing when no row exists, and CInt(Nothing) is 0. Since 0
				' compared with Nothing is True, a missing or zero setting becomes 4.
				PINCodeLength = CInt(CMD.ExecuteScalar)
				If PINCodeLength = Nothing Then
					PINCodeLength = 4
				End If

			End Using
		End Using

	End Sub
#End Region

#Region "GetNumber"
	Public ARNPrefix As Integer = 888 '888 is hard coded in SMS source code so there's no preference setting
	''' <summary>
	''' Default PIN length, used until GetSymmetryPreferences reads a non-zero value.
	''' </summary>
	Public PINCodeLength As Integer = 4
	''' <summary>
	''' Asks the NextSSNQuery stored procedure for the next number in the nine-digit range that
	''' starts with ARNPrefix. Example: prefix 888 gives StartNumber 888000001 and MaxNumber
	''' 888999999. Each call adds two more parameters to DC and switches it to stored-procedure
	''' mode.
	''' </summary>
	Function GetARN(ByVal DC As SqlCommand) As Integer
		Dim StartNumber As Integer = CInt(ARNPrefix.ToString.PadRight(9, "0"c))
		StartNumber += 1
		Dim MaxNumber As Integer = CInt(ARNPrefix.ToString.PadRight(9, "9"c))

		DC.CommandType = CommandType.StoredProcedure
		DC.CommandText = "NextSSNQuery"
		DC.Parameters.Add("@FirstSSNParam", SqlDbType.Int)
		DC.Parameters.Add("@LastSSNParam", SqlDbType.Int)
		DC.Parameters("@FirstSSNParam").Value = StartNumber
		DC.Parameters("@LastSSNParam").Value = MaxNumber

		Return CInt(DC.ExecuteScalar())
	End Function

	''' <summary>
	''' An empty server name throws before any connection is made. Otherwise a new connection and
	''' command are created for this one call.
	''' </summary>
	Function GetARN(ByVal Server As String) As Integer
		If Server = "" Then
			Throw New Exception("No PACS. Can't Get ARN.")
		Else
			Using Cn As New SqlConnection(GetCnString(Server))
				Cn.Open()
				Using Cmd As New SqlCommand("", Cn)

					Return GetARN(Cmd)

				End Using
			End Using
		End If
	End Function

	''' <summary>
	''' Asks NextCredentialCodeQuery for the next credential code for CardNumber, with an upper
	''' limit of 999999. Like GetARN, it adds parameters to DC and switches it to stored-procedure
	''' mode.
	''' </summary>
	Function GetCredentialNumber(ByVal DC As SqlCommand, ByVal CardNumber As Integer) As Integer
		DC.CommandType = CommandType.StoredProcedure
		DC.CommandText = "NextCredentialCodeQuery"
		DC.Parameters.Add("@CardNumberParam", SqlDbType.Int)
		DC.Parameters.Add("@MaxCredentialParam", SqlDbType.Int)
		DC.Parameters("@CardNumberParam").Value = CardNumber
		DC.Parameters("@MaxCredentialParam").Value = 999999

		Return CInt(DC.ExecuteScalar())
	End Function

	Function GetCredentialNumber(ByVal Server As String, ByVal CardNumber As Integer) As Integer
		If Server = "" Then
			Throw New Exception("No PACS. Can't Get Credential Number.")
		Else
			Using Cn As New SqlConnection(GetCnString(Server))
				Cn.Open()
				Using Cmd As New SqlCommand("", Cn)

					Return GetCredentialNumber(Cmd, CardNumber)

				End Using
			End Using
		End If
	End Function
#End Region

#Region "TrimField"
	''' <summary>
	''' Trims a value and cuts it to the field's length limit, chosen from the lower-cased field
	''' name. The limit is 40 for names containing "name" or "personaldata" and for initlet,
	''' inactivecomment and cardidentifier, 128 for employeereference, and 10 for pin; other fields
	''' are only trimmed. A value of exactly one space is kept as it is. Example: "  Smith " for
	''' LastName becomes "Smith".
	''' </summary>
	Function TrimField(ByVal FieldName As String, ByVal FieldValue As String) As String
		Dim retr As String = SafeNull(FieldValue).Trim
		If FieldValue = " " Then retr = FieldValue

		FieldName = FieldName.ToLower
		Dim MaxLength As Integer = 0
		' The tests run independently and later ones would win, but no field name matches more
		' than one of them; "employeereference" contains neither "name" nor "personaldata".
		If FieldName.Contains("name") OrElse FieldName.Contains("personaldata") OrElse
				FieldName = "initlet" OrElse FieldName = "inactivecomment" OrElse FieldName = "cardidentifier" Then
			MaxLength = 40
		End If
		If FieldName = "employeereference" Then
			MaxLength = 128
		End If
		If FieldName = "pin" Then
			MaxLength = 10
		End If
		If MaxLength <> 0 Then
			If retr.Length > MaxLength Then
				Debug.WriteLine("TrimField:" & FieldName)
				' Left from the Visual Basic runtime keeps the first MaxLength characters.
				retr = Left(retr, MaxLength)
			End If
		End If
		Return retr
	End Function
#End Region

End Module
