CREATE TABLE dbo.LaptopDiffgram (ID uniqueidentifier NOT NULL PRIMARY KEY, DataSetNm nvarchar(100) NOT NULL, DatasetVersion nvarchar(20) NULL, Diffgram varbinary(max) NOT NULL, InsertDt datetime NOT NULL)
GO
CREATE TABLE dbo.ForwardFacingID (Name nvarchar(50) NOT NULL PRIMARY KEY, LastID int NOT NULL, CurrentLimit int NOT NULL, NextStartPoint int NULL, NextLimit int NULL, CacheReserveNr int NULL)
GO
CREATE TABLE dbo.ActiveSession (SessionId uniqueidentifier NOT NULL PRIMARY KEY, UserNm nvarchar(50) NULL, Status nchar(1) NOT NULL)
GO
CREATE TABLE dbo.Clinic (ClinicId int NOT NULL PRIMARY KEY, LocalAgencyNr int NOT NULL, ClinicNm nvarchar(100) NOT NULL, AllowLogonIn bit NOT NULL)
GO
CREATE TABLE dbo.StaffPerson (StfpId uniqueidentifier NOT NULL PRIMARY KEY, ClinicId int NOT NULL REFERENCES Clinic (ClinicId), StaffNm nvarchar(100) NOT NULL, CacheNr int NOT NULL)
GO
CREATE TABLE dbo.FoodPackage (FoodPackageId int NOT NULL PRIMARY KEY, LocalAgencyNr int NOT NULL, PackageNm nvarchar(100) NOT NULL)
GO
CREATE TABLE dbo.Vendor (VendorId int NOT NULL PRIMARY KEY, VendorNm nvarchar(100) NOT NULL)
GO
CREATE TABLE dbo.StateFoodItem (FoodItemId int NOT NULL PRIMARY KEY, ItemNm nvarchar(100) NOT NULL, UnitPrice float NULL)
GO
CREATE PROCEDURE dbo.usp_GetUnappliedDiffgrams AS
SELECT ID, DataSetNm, DatasetVersion, Diffgram, InsertDt FROM dbo.LaptopDiffgram
GO
