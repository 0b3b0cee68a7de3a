-- Tables of the SMS (Sms*) and IXRORIO (Ixrorio*) databases that the product upload and the web sync data read; a test creates the blocks it names.
-- @IxrorioProduct
CREATE TABLE [Product] (
  [fldProductCode] NVARCHAR(50),
  [fldProductEANBarcode] BIGINT,
  [fldProductGeneralStatement] NVARCHAR(MAX),
  [fldProductDescription] NVARCHAR(MAX),
  [fldProductFixWeight] MONEY,
  [fldProductMinWeight] MONEY,
  [fldProductMaxWeight] MONEY,
  [fldProductMSAGrade] SMALLINT,
  [fldProductHungStyle] NVARCHAR(2),
  [fldMSAGrillGradeID] BIGINT,
  [fldMSACornGradeID] BIGINT,
  [fldMSARoastGradeID] BIGINT,
  [fldMSAStirFryGradeID] BIGINT,
  [fldMSASlowCookGradeID] BIGINT,
  [fldMSAThinSliceGradeID] BIGINT,
  [fldProductActive] BIT,
  [fldProductEnterPieces] BIT,
  [fldProductPrice] SMALLMONEY,
  [fldProductUseExpiry] BIT,
  [fldProductTareWeight] MONEY,
  [fldProductTypeID] INT,
  [fldProductTax] BIT,
  [fldProductWeightBase] BIT,
  [fldSpecieCode] SMALLINT,
  [fldProductPackage] NVARCHAR(20),
  [fldProductGrade] NVARCHAR(20),
  [fldProductAccountingCode] NVARCHAR(50),
  [fldProductMinLevel] SMALLMONEY,
  [fldProductValue] DECIMAL(18,4),
  [fldProductLevel] DECIMAL(18,4),
  [fldProductPieces] INT,
  [fldProductMinLevel2] SMALLMONEY,
  [fldProductMaxLevel] SMALLMONEY,
  [fldProductLevelDays] NVARCHAR(7),
  [fldProductLevelDays2] NVARCHAR(7),
  [fldProductLastPrint] DATETIME,
  [fldProductTriger] BIT,
  [fldProductLastWarning] DATETIME,
  [fldProductMaxLevel2] SMALLMONEY,
  [fldProductLevelWeight] DECIMAL(18,4),
  [fldProductCounter] BIT,
  [fldProductShelfSize] INT,
  [fldProductPicked] INT,
  [fldProductLocationID] BIGINT,
  [fldProductCustCode] NVARCHAR(50),
  [fldProductNonInventory] BIT,
  [fldProductPackets] SMALLMONEY,
  [fldProductPacked] SMALLMONEY,
  [fldProductPackedWeight] MONEY,
  [fldProductNutritionAllergens] NVARCHAR(MAX),
  [fldProductNutritionIngredients] NVARCHAR(MAX),
  [fldProductNutritionPotassium] SMALLMONEY,
  [fldProductNutritionSodium] SMALLMONEY,
  [fldProductNutritionSugars] SMALLMONEY,
  [fldProductNutritionCarbTotal] SMALLMONEY,
  [fldProductNutritionFat] SMALLMONEY,
  [fldProductNutritionFatTotal] SMALLMONEY,
  [fldProductNutritionProtein] SMALLMONEY,
  [fldProductNutritionEnergy] SMALLMONEY,
  [fldProductNutritionSize] SMALLMONEY,
  [fldProductNutritionServes] SMALLMONEY,
  [fldProductCategoryID] BIGINT,
  [fldProductCustom1] NVARCHAR(MAX),
  [fldProductCustom2] NVARCHAR(MAX),
  [fldProductCustom3] NVARCHAR(MAX),
  [fldProductCustomText1] NVARCHAR(MAX),
  [fldProductCustomText2] NVARCHAR(MAX),
  [fldProductRetailReadyPackage] NVARCHAR(20),
  [fldPriceRetailCost] SMALLMONEY,
  [fldPriceRetailPrice1] SMALLMONEY,
  [fldPriceRetailPrice2] SMALLMONEY,
  [fldPriceRetailPrice3] SMALLMONEY,
  [fldPriceRetailPrice4] SMALLMONEY,
  [fldPriceRetailPrice5] SMALLMONEY,
  [fldPriceRetailPrice6] SMALLMONEY,
  [fldProductRetailReadyDescription] NVARCHAR(200),
  [fldProductPickedTarget] INT,
  [fldProductPickedTargetWeight] SMALLMONEY,
  [fldProductRetailReadyFixWeight] SMALLMONEY,
  [fldProductPiecesDependent] BIT,
  [fldPriceRetailPrice7] SMALLMONEY,
  [fldPriceRetailPrice8] SMALLMONEY,
  [fldPriceRetailPrice9] SMALLMONEY,
  [fldPriceRetailPrice10] SMALLMONEY,
  [fldProductHideReplenishment] BIT,
  [fldProductWarningDays] INT,
  [fldMSAShabuShabuGradeID] BIGINT,
  [fldMSAYakinikuGradeID] BIGINT,
  [fldProductFrozen] BIT,
  [fldProductExport] BIT,
  [fldProductCustom4] NVARCHAR(MAX),
  [fldProductCustom5] NVARCHAR(MAX),
  [ProductIsSynch] BIT NULL,
  [ProductLabel] NVARCHAR(255) NULL,
  [ProductPrice2] DECIMAL(18,4) NULL,
  [ProductPosForeColor] NCHAR(6) NULL,
  [ProductPosBackColor] NCHAR(6) NULL,
  [ProductPosSortOrder] INT NULL,
  [ProductMinPrice] DECIMAL(18,4) NULL,
  [PosAllowDiscount] BIT NOT NULL,
  [IgnoreVariableMeasure] BIT NULL,
  [ProductGLCode] NVARCHAR(50) NULL,
  [fldMSARoastCombiOvenGradeID] INT NULL,
  [fldMSASousVideDicedGradeID] INT NULL,
  [fldMSARoastCold2GradeID] INT NULL,
  [fldMSARoastCold10GradeID] INT NULL,
  [fldModifiedDate] DATETIME NULL,
  [fldProductCartonTareWeight] DECIMAL(18,4) NULL,
  [IntegrationSystemProductSource] NVARCHAR(50) NULL,
  [IntegrationSystemProductID] NVARCHAR(500) NULL,
  [ProductFamilyBarcode] NVARCHAR(500) NULL,
  [fldProductNutritionTransFats] DECIMAL(18,4) NULL,
  [fldProductNutritionPolyunsaturatedFats] DECIMAL(18,4) NULL,
  [fldProductNutritionMonounsaturatedFats] DECIMAL(18,4) NULL,
  PRIMARY KEY ([fldProductCode])
);
-- @SmsProduct
CREATE TABLE [Product] (
  [ProductID] INT IDENTITY(1,1) NOT NULL,
  [ProductPLUCode] NVARCHAR(MAX) NULL,
  [ProductDescription] NVARCHAR(MAX) NULL,
  [ProductInactive] BIT NOT NULL,
  [ProductPrice] MONEY NOT NULL,
  [ProductCost] MONEY NULL,
  [ProductTax] BIT NULL,
  [ProductWeightBased] BIT NOT NULL,
  [ProductWeight] DECIMAL(29,9) NULL,
  [ProductTypeOrder] INT NULL,
  [ProductCategoryID] UNIQUEIDENTIFIER NULL,
  [ProductGroupID] INT NULL,
  [ProductLocationID] INT NULL,
  [ProductAreaID] INT NULL,
  [SpecieCode] SMALLINT NULL,
  [ProductTypeID] INT NULL,
  [ProductPackagingID] INT NULL,
  [PackSizeID] INT NULL,
  [CompanyTypeID] SMALLINT NULL,
  [UnitOfMeasureID] INT NULL,
  [ProductBrandName] NVARCHAR(MAX) NULL,
  [ProductCustomText1] NVARCHAR(MAX) NULL,
  [ProductCustomText2] NVARCHAR(MAX) NULL,
  [ProductCustomText3] NVARCHAR(MAX) NULL,
  [ProductCustomText4] NVARCHAR(MAX) NULL,
  [ProductCustomText5] NVARCHAR(MAX) NULL,
  [CyhperType] NVARCHAR(MAX) NULL,
  [PriceLvl1] MONEY NULL,
  [PriceLvl2] MONEY NULL,
  [PriceLvl3] MONEY NULL,
  [PriceLvl4] MONEY NULL,
  [PriceLvl5] MONEY NULL,
  [PriceLvl6] MONEY NULL,
  [PriceLvl7] MONEY NULL,
  [PriceLvl8] MONEY NULL,
  [PriceLvl9] MONEY NULL,
  [PriceLvl10] MONEY NULL,
  PRIMARY KEY ([ProductID])
);
-- @SmsProductCategory
CREATE TABLE [ProductCategory] (
  [ProductCategoryID] UNIQUEIDENTIFIER NULL,
  [ProductCategoryDescription] NVARCHAR(400) NULL,
  [ProductCategoryActive] BIT NULL
);
-- @SmsCompanyType
CREATE TABLE [CompanyType] (
  [CompanyTypeID] SMALLINT NULL,
  [CompanyTypeDesc] NVARCHAR(400) NULL
);
-- @IxrorioProductCategory
CREATE TABLE [ProductCategory] (
  [fldProductCategoryID] BIGINT NULL,
  [fldProductCategoryDescription] NVARCHAR(400) NULL
);
-- @SmsPackSize
CREATE TABLE [PackSize] (
  [PackSizeID] INT NULL,
  [PackSizeDescription] NVARCHAR(400) NULL,
  [PackSizeEnabled] BIT NULL
);
-- @IxrorioProductLocation
CREATE TABLE [ProductLocation] (
  [fldProductLocationID] BIGINT NULL,
  [fldProductLocationDescription] NVARCHAR(400) NULL
);
-- @SmsProductGroup
CREATE TABLE [ProductGroup] (
  [ProductGroupID] INT NULL,
  [ProductGroupDescription] NVARCHAR(400) NULL
);
-- @IxrorioPackage
CREATE TABLE [Package] (
  [fldPackageCode] NVARCHAR(400) NULL,
  [fldPackageDescription] NVARCHAR(400) NULL
);
-- @SmsSpecies
CREATE TABLE [Species] (
  [SpecieCode] SMALLINT NULL,
  [SpecieDescription] NVARCHAR(400) NULL
);
-- @IxrorioSpecies
CREATE TABLE [Species] (
  [fldSpecieCode] SMALLINT NULL,
  [fldSpecieDescription] NVARCHAR(400) NULL
);
-- @IxrorioProductAdditional
CREATE TABLE [ProductAdditional] (
  [fldProductCode] NVARCHAR(400) NULL,
  [fldProductCoOLDescription] NVARCHAR(400) NULL,
  [fldProductCoOLPercentage] DECIMAL(18,4) NULL
);
-- @SmsProductPackaging
CREATE TABLE [ProductPackaging] (
  [ProductPackagingID] INT NULL,
  [ProductPackaging] NVARCHAR(400) NULL
);
-- @IxrorioProductType
CREATE TABLE [ProductType] (
  [fldProductTypeID] INT NULL,
  [fldProductTypeDescription] NVARCHAR(400) NULL
);
-- @SmsProductArea
CREATE TABLE [ProductArea] (
  [ProductAreaID] INT NULL,
  [ProductAreaDescription] NVARCHAR(400) NULL
);
-- @SmsProductLocation
CREATE TABLE [ProductLocation] (
  [ProductLocationID] INT NULL,
  [ProductLocationDescription] NVARCHAR(400) NULL,
  [ProductLocationActive] BIT NULL
);
-- @SmsWebOrderSites
CREATE TABLE [WebOrderSites] (
  [WebOrderSiteID] UNIQUEIDENTIFIER NULL,
  [WebOrderSiteName] NVARCHAR(400) NULL,
  [WebOrderSiteType] NVARCHAR(400) NULL
);
-- @SmsWooProductImage
CREATE TABLE [WooProductImage] (
  [ProductPLUCode] NVARCHAR(400) NULL,
  [WooProductImageFileName] NVARCHAR(400) NULL,
  [WooProductImageMD5] VARBINARY(16) NULL,
  [WooProductImageMediaID] INT NULL
);
-- @SmsProductType
CREATE TABLE [ProductType] (
  [ProductTypeID] INT NOT NULL,
  [ProductType] NVARCHAR(400) NULL,
  [ProductExoGroupID] INT NULL
);
-- @SmsWebOrderSiteProducts
CREATE TABLE [WebOrderSiteProducts] (
  [WebOrderSiteProductID] UNIQUEIDENTIFIER NOT NULL,
  [WebOrderSiteID] UNIQUEIDENTIFIER NOT NULL,
  [ProductID] INT NOT NULL,
  [WebOrderSiteProductOrderQtyMinOverride] DECIMAL(18,4) NULL,
  [WebOrderSiteProductOrderQtyMaxOverride] DECIMAL(18,4) NULL,
  [WebOrderSiteProductOrderQtyStepOverride] DECIMAL(18,4) NULL
);
-- @IxrorioProductPicture
CREATE TABLE [ProductPicture] (
  [fldProductCode] NVARCHAR(50) NULL,
  [fldProductPicture] NVARCHAR(400) NULL
);
-- @SmsCompanyCategory
CREATE TABLE [CompanyCategory] (
  [CompanyCategoryID] UNIQUEIDENTIFIER NOT NULL,
  [CompanyID] DECIMAL(18,4) NULL,
  [CategoryID] DECIMAL(18,4) NULL,
  [CompanyCategoryActive] BIT NULL,
  [CategoryDescription] NVARCHAR(100) NULL /*string*/,
  PRIMARY KEY ([CompanyCategoryID])
);
-- @SmsCompanyLink
CREATE TABLE [CompanyLink] (
  [CompanyLinkID] UNIQUEIDENTIFIER NOT NULL,
  [SourceCompanyID] INT NOT NULL,
  [DestCompanyID] INT NOT NULL,
  PRIMARY KEY ([CompanyLinkID])
);
-- @SmsCompanyProduct
CREATE TABLE [CompanyProduct] (
  [CompanyProductID] UNIQUEIDENTIFIER NOT NULL,
  [CompanyID] BIGINT NOT NULL,
  [ProductID] BIGINT NOT NULL,
  [CompanyProductActive] BIT NOT NULL,
  [CompanyProductModified] BIT NULL,
  [CompanyProductRequired] BIT NULL,
  PRIMARY KEY ([CompanyProductID])
);
-- @SmsCompanyProductNote
CREATE TABLE [CompanyProductNote] (
  [CompanyProductNoteID] UNIQUEIDENTIFIER NOT NULL,
  [CompanyID] DECIMAL(18,4) NULL,
  [ProductID] DECIMAL(18,4) NULL,
  [Note] NVARCHAR(200) NULL /*string*/,
  PRIMARY KEY ([CompanyProductNoteID])
);
-- @SmsOrderTemplates
CREATE TABLE [OrderTemplates] (
  [OrderTemplateID] INT IDENTITY(1,1) NOT NULL,
  [OrderTemplateActive] BIT NOT NULL,
  [OrderTemplateDescription] NVARCHAR(250) NULL /*string*/,
  [CompanyID] INT NULL,
  [OrderTemplateOrderNo] NVARCHAR(50) NULL /*string*/,
  [OrderTemplateOrderInstructions] NVARCHAR(500) NULL /*string*/,
  [OrderTemplateOrderNote] NVARCHAR(500) NULL /*string*/,
  [OrderTemplateAll] BIT NULL,
  [OrderTemplateMon] BIT NULL,
  [OrderTemplateTue] BIT NULL,
  [OrderTemplateWed] BIT NULL,
  [OrderTemplateThu] BIT NULL,
  [OrderTemplateFri] BIT NULL,
  [OrderTemplateSat] BIT NULL,
  [OrderTemplateSun] BIT NULL,
  PRIMARY KEY ([OrderTemplateID])
);
-- @SmsOrderTemplatesDetails
CREATE TABLE [OrderTemplatesDetails] (
  [OrderTemplateID] INT NOT NULL,
  [ProductID] INT NOT NULL,
  [OrderTemplateQty] SMALLMONEY NOT NULL,
  [OrderTemplatePrice] SMALLMONEY NOT NULL,
  [OrderTemplateNote] NVARCHAR(MAX) NULL /*string*/,
  [OrderTemplateItemType] NVARCHAR(50) NULL /*string*/,
  [OrderTemplatesOrder] INT NULL,
  PRIMARY KEY ([OrderTemplateID], [ProductID])
);
-- @SmsProductUnitOfMeasure
CREATE TABLE [ProductUnitOfMeasure] (
  [ProductUnitOfMeasureID] UNIQUEIDENTIFIER NOT NULL,
  [ProductID] INT NOT NULL,
  [UnitOfMeasureID] INT NOT NULL,
  [ProductUnitOfMeasureMultiplier] DECIMAL(18,4) NOT NULL,
  [ProductUomMin] DECIMAL(18,4) NULL,
  [ProductUomMax] DECIMAL(18,4) NULL,
  [ProductUomStep] DECIMAL(18,4) NULL,
  PRIMARY KEY ([ProductUnitOfMeasureID])
);
-- @SmsSpecials
CREATE TABLE [Specials] (
  [SpecialID] INT IDENTITY(1,1) NOT NULL,
  [SpecialDescription] NVARCHAR(250) NULL /*string*/,
  [SpecialStartDate] DATETIME NOT NULL,
  [SpecialEndDate] DATETIME NOT NULL,
  [SpecialActive] BIT NOT NULL,
  [SpecialAllLevels] BIT NOT NULL,
  [SpecialWebOnly] BIT NULL,
  PRIMARY KEY ([SpecialID])
);
-- @SmsSpecialsProducts
CREATE TABLE [SpecialsProducts] (
  [SpecialID] INT NOT NULL,
  [ProductID] INT NOT NULL,
  [SpecialPrice] SMALLMONEY NOT NULL,
  PRIMARY KEY ([SpecialID], [ProductID])
);
-- @SmsUnitOfMeasure
CREATE TABLE [UnitOfMeasure] (
  [UnitOfMeasureID] INT IDENTITY(1,1) NOT NULL,
  [UnitOfMeasureDescription] NVARCHAR(50) NULL /*string*/,
  [UnitOfMeasureActive] BIT NOT NULL,
  PRIMARY KEY ([UnitOfMeasureID])
);
-- @SmsCompany
CREATE TABLE [Company] (
  [CompanyID] INT NOT NULL,
  [CompanyName] NVARCHAR(MAX) NULL,
  [CompanyCode] NVARCHAR(MAX) NULL,
  [CompanyAddress] NVARCHAR(MAX) NULL,
  [CompanyPricingLevel] INT NOT NULL,
  [CompanyRebate] DECIMAL(18,4) NULL,
  [GroupID] INT NULL,
  [StateID] INT NULL,
  [SuburbID] INT NULL,
  [CompanyInactive] BIT NOT NULL,
  [CompanyEmailAddress] NVARCHAR(200) NULL,
  [CompanyCreditDays] NVARCHAR(20) NULL,
  [MinDeliveryDays] INT NULL,
  [CompanyStatus] INT NULL,
  PRIMARY KEY ([CompanyID])
);
-- @SmsConfig
CREATE TABLE [Config] (
  [fldConfigKey] NVARCHAR(100) NOT NULL,
  [fldConfigValue] NVARCHAR(MAX) NULL,
  PRIMARY KEY ([fldConfigKey])
);
-- @SmsProductException
CREATE TABLE [ProductException] (
  [CompanyID] INT NOT NULL,
  [ProductID] INT NOT NULL,
  [ExceptionPrice] MONEY NOT NULL,
  [ExceptionDateRequired] BIT NOT NULL,
  [ExceptionStartDate] DATETIME NULL,
  [ExceptionEndDate] DATETIME NULL,
  [ExceptionActive] BIT NOT NULL
);
-- @SmsSpecialsCompany
CREATE TABLE [SpecialsCompany] (
  [SpecialID] INT NOT NULL,
  [CompanyID] INT NOT NULL
);
-- @SmsGroups
CREATE TABLE [Groups] (
  [GroupID] INT NOT NULL,
  [GroupName] NVARCHAR(100) NULL,
  [GroupActive] BIT NULL
);
-- @SmsxAbbreviatedType
CREATE TABLE [xAbbreviatedType] (
  [AbbreviatedString] NVARCHAR(50) NULL,
  [FullString] NVARCHAR(200) NULL
);
