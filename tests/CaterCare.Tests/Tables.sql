-- Tables the CaterCare and Spotless tasks read beyond those of ../SmsOrders.Tests/Tables.sql (columns as the Db classes and the tasks' queries read them).
-- @CaterCareProcessedFile
CREATE TABLE [CaterCareProcessedFile] (
  [ProcessedFileID] INT IDENTITY(1,1) NOT NULL,
  [FileType] INT NOT NULL,
  [Supplier] INT NOT NULL,
  [Identifier] NVARCHAR(20) NULL,
  [Disposition] NVARCHAR(200) NULL,
  [OrderID] INT NULL,
  [IsCredit] BIT NULL,
  PRIMARY KEY ([ProcessedFileID])
);
-- @CaterCarePurchaseOrderResponses
CREATE TABLE [CaterCarePurchaseOrderResponses] (
  [PurchaseOrderResponseID] INT IDENTITY(1,1) NOT NULL,
  [OrderID] INT NOT NULL,
  [PurchaseOrderResponseNumber] INT NOT NULL,
  [PurchaseOrderResponseIdentifier] NVARCHAR(200) NULL,
  [PurchaseOrderResponseStatus] INT NOT NULL,
  [PurchaseOrderResponseFailCount] INT NOT NULL,
  [PurchaseOrderResponseFailReason] NVARCHAR(MAX) NULL,
  [PurchaseOrderResponseCreated] DATETIME2 NOT NULL,
  [PurchaseOrderResponseUploaded] DATETIME2 NULL,
  PRIMARY KEY ([PurchaseOrderResponseID])
);
-- @CaterCareCompanyMap
CREATE TABLE [CaterCareCompanyMap] (
  [CaterCareCompanyMapID] INT IDENTITY(1,1) NOT NULL,
  [CaterCareCompanyCode] NVARCHAR(50) NULL,
  [MappedCompanyCode] NVARCHAR(50) NULL,
  [CaterCareCompanyMapActive] BIT NOT NULL,
  PRIMARY KEY ([CaterCareCompanyMapID])
);
-- @Credits
CREATE TABLE [Credits] (
  [CreditID] INT IDENTITY(1,1) NOT NULL,
  [CompanyID] INT NOT NULL,
  [RequestedDate] DATETIME NOT NULL,
  [CustomerReference] NVARCHAR(20) NULL,
  [OrderID] INT NOT NULL,
  [CreditReasonID] INT NULL,
  [Comment] NVARCHAR(500) NULL,
  [CreditApproved] BIT NOT NULL,
  [ApprovedByID] INT NULL,
  [Imported] BIT NULL,
  [Restock] BIT NULL,
  [CreditCreated] DATETIME NULL,
  [CreditCreatedByID] DECIMAL(18,0) NULL,
  [CreditInternalNote] NVARCHAR(1000) NULL,
  [OrdersLocationID] INT NULL,
  [CreditOrderID] INT NULL,
  [DriverPickup] BIT NOT NULL DEFAULT 0,
  [ExternalCreditID] NVARCHAR(20) NULL,
  [CreditExportedBC] BIT NULL,
  [CreditExportedBCDate] DATETIME2 NULL,
  PRIMARY KEY ([CreditID])
);
-- @CreditLines
CREATE TABLE [CreditLines] (
  [CreditLineID] INT IDENTITY(1,1) NOT NULL,
  [CreditID] INT NOT NULL,
  [ProductID] INT NOT NULL,
  [RequestedQuantity] DECIMAL(18,4) NOT NULL,
  [RequestedItemPrice] DECIMAL(18,4) NOT NULL,
  [AcceptedQuantity] DECIMAL(18,4) NOT NULL DEFAULT 0,
  [AcceptedItemPrice] DECIMAL(18,4) NOT NULL DEFAULT 0,
  [Notes] NTEXT NULL,
  [CreditLineQty] DECIMAL(18,4) NULL,
  [RequestedCarton] INT NULL,
  [AcceptedCarton] INT NULL,
  [Modified] DATETIME NULL,
  [ExternalLineNumber] NVARCHAR(MAX) NULL,
  PRIMARY KEY ([CreditLineID])
);
-- @Groups
CREATE TABLE [Groups] (
  [GroupID] INT NOT NULL,
  [GroupName] NVARCHAR(100) NULL,
  PRIMARY KEY ([GroupID])
);
-- @Suburb
CREATE TABLE [Suburb] (
  [SuburbID] INT NOT NULL,
  [SuburbName] NVARCHAR(100) NULL,
  [SuburbPostcode] NVARCHAR(10) NULL,
  PRIMARY KEY ([SuburbID])
);
-- @State
CREATE TABLE [State] (
  [StateID] INT NOT NULL,
  [StateName] NVARCHAR(50) NULL,
  PRIMARY KEY ([StateID])
);
-- @ProductGroup
CREATE TABLE [ProductGroup] (
  [ProductGroupID] INT NOT NULL,
  [ProductGroupDescription] NVARCHAR(100) NULL,
  PRIMARY KEY ([ProductGroupID])
);
-- @ProductPackaging
CREATE TABLE [ProductPackaging] (
  [ProductPackagingID] INT NOT NULL,
  PRIMARY KEY ([ProductPackagingID])
);
-- @UnitOfMeasure
CREATE TABLE [UnitOfMeasure] (
  [UnitOfMeasureID] INT IDENTITY(1,1) NOT NULL,
  [UnitOfMeasureDescription] NVARCHAR(50) NULL,
  [UnitOfMeasureActive] BIT NOT NULL,
  PRIMARY KEY ([UnitOfMeasureID])
);
-- @SpotlessLog
CREATE TABLE [SpotlessLog] (
  [SpotlessLogID] INT IDENTITY(1,1) NOT NULL,
  [Timestamp] DATETIME2 NOT NULL,
  [RequestXml] NVARCHAR(MAX) NOT NULL,
  [SpotlessOrderID] NVARCHAR(20) NOT NULL,
  [SpotlessOrderDate] DATETIME2 NOT NULL,
  [SpotlessDeliveryDate] DATETIME2 NOT NULL,
  [OrderSite] NVARCHAR(20) NULL,
  [OrderID] INT NULL,
  [Error] NVARCHAR(MAX) NULL,
  [Reported] BIT NOT NULL,
  PRIMARY KEY ([SpotlessLogID])
);
