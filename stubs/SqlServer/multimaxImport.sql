-- Schema of the SQL Server stand-in's catalog multimaxImport: the tables and columns that RenvoLin's SQL names.
CREATE TABLE DataImportTable (RecordStatus int NOT NULL, BatchReference nvarchar(40) NULL, CardNumber int NULL, FirstName nvarchar(40) NULL, LastName nvarchar(40) NULL);
CREATE TABLE MessageTable (RecordStatus int NOT NULL, Message nvarchar(200) NULL);
CREATE TABLE TxnImportTable (TxnDateTime datetime NULL, WhatField nvarchar(200) NULL, WhereField nvarchar(200) NULL, FirstName nvarchar(40) NULL,
    LastName nvarchar(40) NULL, TimeZone nvarchar(40) NULL, AlarmColour int NULL, AlarmPriority int NULL, Alarm bit NULL, CompanyID int NULL DEFAULT 0,
    DeviceID int NULL, DeviceType int NULL, ResponseMnemonic int NULL, CardNumber int NULL, CustomerCode int NULL);
