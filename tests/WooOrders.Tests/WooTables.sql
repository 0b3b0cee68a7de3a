-- Tables of the web order sites, in the '-- @Name' blocks of ../SmsOrders.Tests/Tables.sql.
-- @WebOrderSites
CREATE TABLE [WebOrderSites] (
  [WebOrderSiteID] UNIQUEIDENTIFIER NOT NULL,
  [WebOrderSiteName] NVARCHAR(MAX) NULL,
  [WebOrderSiteType] NVARCHAR(MAX) NULL,
  PRIMARY KEY ([WebOrderSiteID])
);
-- @WebOrderDownloaded
CREATE TABLE [WebOrderDownloaded] (
  [WebOrderDownloadedID] UNIQUEIDENTIFIER NOT NULL,
  [WebOrderSiteID] UNIQUEIDENTIFIER NOT NULL,
  [WebOrderDownloadedOrderIdentifier] NVARCHAR(MAX) NULL,
  PRIMARY KEY ([WebOrderDownloadedID])
);
