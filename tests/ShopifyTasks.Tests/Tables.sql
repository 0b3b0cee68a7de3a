-- Tables the Shopify jobs use beside those of ../Data.Tests/Tables.sql; one block per "-- @Name".
-- @PosShopifyOrderPick
CREATE TABLE [PosShopifyOrderPick] (
  [OrderPickID] UNIQUEIDENTIFIER NOT NULL,
  [SaleID] BIGINT NULL,
  [OrderPickCreated] DATETIME NOT NULL,
  [OrderPickDownloaded] DATETIME NOT NULL,
  [OrderPickShopifyID] BIGINT NOT NULL,
  [OrderPickShopifyOrderNo] NVARCHAR(50) NULL,
  [OrderPickShopifyFirstName] NVARCHAR(100) NULL,
  [OrderPickShopifyLastName] NVARCHAR(100) NULL,
  [OrderPickShopifyCompany] NVARCHAR(100) NULL,
  [OrderPickShopifyPhone] NVARCHAR(50) NULL,
  [OrderPickShopifyEmail] NVARCHAR(100) NULL,
  [OrderPickNotes] NVARCHAR(MAX) NULL,
  [OrderPickTotalIncTax] MONEY NOT NULL,
  [OrderPickTotalTax] MONEY NOT NULL,
  [OrderPickShippingTotalIncTax] MONEY NOT NULL,
  [OrderPickShippingTotalTax] MONEY NOT NULL,
  [OrderPickUploaded] BIT NOT NULL,
  PRIMARY KEY ([OrderPickID])
);
-- @PosShopifyOrderPickItem
CREATE TABLE [PosShopifyOrderPickItem] (
  [OrderPickItemID] UNIQUEIDENTIFIER NOT NULL,
  [OrderPickID] UNIQUEIDENTIFIER NOT NULL,
  [OrderPickItemShopifyID] BIGINT NOT NULL,
  [ProductCode] NVARCHAR(50) NULL,
  [OrderPickItemWeightBased] BIT NOT NULL,
  [OrderPickItemQuantity] MONEY NOT NULL,
  [OrderPickItemWeight] MONEY NOT NULL,
  [OrderPickItemNotes] NVARCHAR(MAX) NULL,
  [OrderPickItemTaxable] BIT NOT NULL,
  [OrderPickItemUnitPriceIncTax] MONEY NOT NULL,
  [OrderPickItemUnitPriceTax] MONEY NOT NULL,
  PRIMARY KEY ([OrderPickItemID])
);
-- @SalesProducts
CREATE TABLE [SalesProducts] (
  [fldSaleID] BIGINT,
  [fldSaleProductID] INT,
  [fldSaleProductCode] NVARCHAR(25),
  [fldSaleProductWeight] SMALLMONEY,
  [fldSaleProductPrice] MONEY,
  [fldSaleProductQuantity] INT,
  [fldSaleProductDescription] NVARCHAR(100),
  [fldSaleProductTax] SMALLMONEY,
  [fldSaleProductPriceOrg] MONEY,
  [fldSaleProductPricePerUnit] MONEY,
  [fldSaleProductManualWeight] BIT,
  [fldSaleProductManualPrice] BIT,
  [fldSaleProductWeightBased] BIT,
  [fldSaleProductCostPrice] SMALLMONEY,
  [GiftCardID] INT NULL,
  [ScannedBarcode] NVARCHAR(60) NULL,
  [IsWeightCalculated] BIT NULL,
  [ParentSaleProductID] INT NULL,
  [PosKitItemID] UNIQUEIDENTIFIER NULL,
  [PosKitID] UNIQUEIDENTIFIER NULL,
  [Notes] NVARCHAR(MAX) NULL,
  [IsSpecial] BIT NULL,
  [PriceBreakPricePerUnitIncTax] MONEY NULL,
  [PriceBreakTaxPerItem] MONEY NULL,
  [Taxable] BIT NULL,
  [ProductPLU] NVARCHAR(50) NULL,
  [Printed] BIT NULL,
  [GiftCardCode] NVARCHAR(32) NULL,
  [IsPriceBreak] BIT NULL,
  [PosProductOptionID] UNIQUEIDENTIFIER NULL,
  [IsSurchargeRow] BIT NULL,
  [IsDiscountable] BIT NULL,
  PRIMARY KEY ([fldSaleID], [fldSaleProductID])
);
-- @Config
CREATE TABLE [Config] (
  [fldConfigKey] NVARCHAR(50) NOT NULL,
  [fldConfigValue] NVARCHAR(MAX) NULL,
  PRIMARY KEY ([fldConfigKey])
);
-- @ShopOrders
CREATE TABLE [Orders] (
  [OrderID] INT IDENTITY(1,1) NOT NULL,
  [OrderTotal] MONEY NULL,
  [OrderTotalInc] MONEY NULL,
  [OrderInactive] BIT NOT NULL,
  [OrderExported] BIT NOT NULL,
  [OrderPrinted] BIT NOT NULL,
  [OrderCreatedSource] NVARCHAR(50) NULL,
  PRIMARY KEY ([OrderID])
);
-- @ShopOrdersDetails
CREATE TABLE [OrdersDetails] (
  [OrderDetailsID] INT IDENTITY(1,1) NOT NULL,
  [OrderID] INT NOT NULL,
  [ProductID] INT NOT NULL,
  [ItemUnitPrice] MONEY NOT NULL,
  [OrderItemQuantity] INT NULL,
  [OrderItemWeight] MONEY NULL,
  [OrderItemWeightBased] BIT NOT NULL,
  PRIMARY KEY ([OrderDetailsID])
);
-- @OrdersDelivery
CREATE TABLE [OrdersDelivery] (
  [OrderDeliveryID] UNIQUEIDENTIFIER NOT NULL,
  [OrderID] INT NOT NULL,
  [OnlineOrderID] BIGINT NULL,
  [OrderDeliveryCompleted] BIT NULL,
  PRIMARY KEY ([OrderDeliveryID])
);
