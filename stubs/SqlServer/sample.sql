-- Sample data for the SQL Server stand-in: a company, two readers, one card with access to reader 1
-- through time code 1 (every day, all day), and two failed import rows with their messages.
USE multimax
INSERT INTO CompanyTable VALUES (1, 'Example Company');
INSERT INTO ReaderTable VALUES (1, 'Front Door', 1), (2, 'Back Door', 1);
INSERT INTO CardInfoTable (CardInfoID, CardID, CardNumber, InactiveDateTime, ActiveDateTime) VALUES (100, 10, 1234, '2099-12-31 00:00:00', '2000-01-01 00:00:00');
INSERT INTO CardHolderAccessXrTable VALUES (50, 10, 1);
INSERT INTO CardHolderReaderXrTable VALUES (50, 1, 1);
INSERT INTO TimePeriodXRTable VALUES (1, 0, 1439);
INSERT INTO TimePeriodUsedTable VALUES (1, 1, 0), (1, 1, 1), (1, 1, 2), (1, 1, 3), (1, 1, 4), (1, 1, 5), (1, 1, 6);
INSERT INTO VersionTable VALUES ('7.1.2', '(30)');
USE multimaxImport
INSERT INTO MessageTable VALUES (2, 'Card number already in use'), (3, 'Last name missing');
INSERT INTO DataImportTable (RecordStatus, BatchReference, CardNumber, FirstName, LastName) VALUES (2, 'B1', 1234, 'Ann', 'Lee'), (3, 'B1', 5678, 'Bo', NULL);
