-- Schema of the SQL Server stand-in's catalog multimax: the tables and columns that RenvoLin's SQL names.
CREATE TABLE CompanyTable (CompanyID int NOT NULL, CompanyName nvarchar(40) NULL);
CREATE TABLE ReaderTable (ReaderID int NOT NULL, ReaderName nvarchar(40) NULL, CompanyID int NULL);
CREATE TABLE CardPersonalDataTitleTable (PersonalDataID int NOT NULL, PersonalDataTitle nvarchar(40) NULL, CompanyID int NULL);
CREATE TABLE VisitorPersonalDataTitleTable (PersonalDataID int NOT NULL, PersonalDataTitle nvarchar(40) NULL, CompanyID int NULL);
CREATE TABLE CardImageTable (CardID int NOT NULL, ImageFile bit NOT NULL);
CREATE TABLE CardHolderFaceTable (CardID int NOT NULL, Face image NULL);
CREATE TABLE VersionTable (ReleaseVersion nvarchar(20) NULL, BuildLevel nvarchar(20) NULL);
CREATE TABLE ReaderGroupXrTable (ReaderGroupID int NOT NULL, ReaderID int NOT NULL);
CREATE TABLE AccessGroupTable (AccessGroupID int NOT NULL, AccessGroupName nvarchar(40) NULL);
CREATE TABLE AccessGroupReaderXrTable (AccessGroupID int NOT NULL, ReaderID int NOT NULL, TimeCodeID int NULL);
CREATE TABLE AccessGroupReaderGroupXrTable (AccessGroupID int NOT NULL, ReaderGroupID int NOT NULL, TimeCodeID int NULL);
CREATE TABLE CardHolderPersonalDataXrTable (CardID int NOT NULL, PersonalDataID int NOT NULL, PersonalDataItem nvarchar(40) NULL);
CREATE TABLE IntegratedModulesTable (DriverID int NOT NULL, DriverType int NULL, DriverName nvarchar(40) NULL, AllowReport bit NULL, AllowReportDefault bit NULL, RegionID int NULL);
CREATE TABLE CardInfoTable (CardInfoID int NOT NULL, CardID int NOT NULL, CardNumber int NULL, CredentialCode int NULL, SSN int NULL,
    InactiveDateTime datetime NULL, Inactive bit NOT NULL DEFAULT 0, ForcedInactive bit NOT NULL DEFAULT 0, Lost bit NOT NULL DEFAULT 0,
    ActiveDateTime datetime NULL, StopBadge bit NOT NULL DEFAULT 0, IndividualForcedInactive bit NOT NULL DEFAULT 0);
CREATE TABLE CardHolderAccessXrTable (CardHolderAccessXrID int NOT NULL, CardID int NOT NULL, IsValid bit NOT NULL DEFAULT 1);
CREATE TABLE CardHolderReaderXrTable (CardHolderAccessXrID int NOT NULL, ReaderID int NOT NULL, TimeCodeID int NULL);
CREATE TABLE CardHolderReaderGroupXrTable (CardHolderAccessXrID int NOT NULL, ReaderGroupID int NOT NULL, TimeCodeID int NULL);
CREATE TABLE CardHolderAccessGroupXrTable (CardHolderAccessXrID int NOT NULL, AccessGroupID int NOT NULL);
CREATE TABLE BadgeFormatTable (BadgeFormatID int NOT NULL, BadgeFormatName nvarchar(40) NULL);
CREATE TABLE BadgeAccessXrTable (BadgeAccessXrID int NOT NULL, BadgeFormatID int NOT NULL, IsEnabled bit NOT NULL DEFAULT 1, IsValid bit NOT NULL DEFAULT 1,
    ActivateAtThreatLevel int NOT NULL DEFAULT 0, DeactivateAtThreatLevel int NOT NULL DEFAULT 0);
CREATE TABLE BadgeReaderXrTable (BadgeAccessXrID int NOT NULL, ReaderID int NOT NULL, TimeCodeID int NULL);
CREATE TABLE BadgeReaderGroupXrTable (BadgeAccessXrID int NOT NULL, ReaderGroupID int NOT NULL, TimeCodeID int NULL);
CREATE TABLE BadgeAccessGroupXrTable (BadgeAccessXrID int NOT NULL, AccessGroupID int NOT NULL);
CREATE TABLE TimePeriodUsedTable (TimeCodeID int NOT NULL, TimePeriodID int NOT NULL, DayOfWeek int NOT NULL);
CREATE TABLE TimePeriodXRTable (TimePeriodID int NOT NULL, StartTime int NOT NULL, StopTime int NOT NULL);
CREATE TABLE ThreatConditionTable (ThreatLevel int NOT NULL, Name nvarchar(40) NULL, Colour int NULL);
CREATE TABLE GeneralInformationTable (ThreatLevel int NOT NULL);
CREATE TABLE PreferencesTable (VisitorMaximumNoOfDaysEnabled bit NOT NULL, VisitorMaximumNoOfDays int NOT NULL, AdvanceRetardCheck bit NOT NULL, ShowMultipleCards bit NOT NULL);
CREATE TABLE SystemAttributeTable (SSNDigits int NULL);
CREATE TABLE PreferencesPropBagTable (ItemType nvarchar(40) NOT NULL, ItemState nvarchar(40) NULL);
