-- Point-of-sale tables that clsPackageDetailReportMySQL reads: only the columns its queries use.
CREATE TABLE IF NOT EXISTS Products (ProductID int NOT NULL PRIMARY KEY, ProductCode varchar(50), ProductName varchar(50),
  ProductSet int NOT NULL DEFAULT 0, Deleted tinyint NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS Members (MemberID int NOT NULL PRIMARY KEY, MemberFirstName varchar(50), MemberLastName varchar(50),
  Deleted tinyint NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS PackageDetail (PackageID int NOT NULL, ProductLevelID int NOT NULL, ProductCode varchar(50),
  PackageNumber varchar(50), ExpireDate datetime, MemberID int NOT NULL DEFAULT 0, PackageFirstName varchar(50),
  PackageLastName varchar(50), Deleted tinyint NOT NULL DEFAULT 0, PRIMARY KEY (PackageID, ProductLevelID));
CREATE TABLE IF NOT EXISTS PackageHistory (PackageHistoryID int NOT NULL PRIMARY KEY, PackageID int NOT NULL,
  ProductLevelID int NOT NULL, PackageStatus tinyint NOT NULL, ProductCode varchar(50), CommissionPrice decimal(18,4),
  TransactionID int, ComputerID int, OrderDetailID int);
CREATE TABLE IF NOT EXISTS OrderTransaction (TransactionID int NOT NULL, ComputerID int NOT NULL, SaleDate datetime,
  PRIMARY KEY (TransactionID, ComputerID));
CREATE TABLE IF NOT EXISTS OrderDetail (OrderDetailID int NOT NULL, TransactionID int NOT NULL, ComputerID int NOT NULL,
  StartTime datetime, DurationTime int NOT NULL DEFAULT 0, StaffID int NOT NULL DEFAULT 0,
  PRIMARY KEY (OrderDetailID, TransactionID, ComputerID));
CREATE TABLE IF NOT EXISTS Staffs (StaffID int NOT NULL PRIMARY KEY, StaffCode varchar(50), StaffFirstName varchar(50),
  StaffLastName varchar(50));
CREATE TABLE IF NOT EXISTS Commission (CommissionID int NOT NULL PRIMARY KEY, TypeID int NOT NULL, Activated tinyint NOT NULL);
CREATE TABLE IF NOT EXISTS CommissionProducts (CommissionID int NOT NULL, ProductID int NOT NULL, CommAmount decimal(18,2),
  CommPercent decimal(18,2), PRIMARY KEY (CommissionID, ProductID));
