-- Database SMS (setting ConnectionStringSMS): the shop management system's products, orders,
-- companies and gift cards, as the web service uses them. No data rows.

CREATE TABLE [Product] (
    ProductID int IDENTITY(1, 1) NOT NULL PRIMARY KEY,
    ProductPLUCode varchar(20) NULL,
    ProductTypeID int NULL,
    ProductDescription varchar(255) NULL,
    ProductPackagingID int NULL,
    ProductPrice money NULL,
    PriceLvl1 money NULL,
    PriceLvl2 money NULL,
    PriceLvl3 money NULL,
    PriceLvl4 money NULL,
    PriceLvl5 money NULL,
    PriceLvl6 money NULL,
    PriceLvl7 money NULL,
    PriceLvl8 money NULL,
    PriceLvl9 money NULL,
    PriceLvl10 money NULL,
    PriceLvl11 money NULL,
    PriceLvl12 money NULL,
    PriceLvl13 money NULL,
    PriceLvl14 money NULL,
    PriceLvl15 money NULL,
    PriceLvl16 money NULL,
    PriceLvl17 money NULL,
    PriceLvl18 money NULL,
    PriceLvl19 money NULL,
    PriceLvl20 money NULL,
    PriceLvl21 money NULL,
    PriceLvl22 money NULL,
    PriceLvl23 money NULL,
    PriceLvl24 money NULL,
    PriceLvl25 money NULL,
    PriceLvl26 money NULL,
    PriceLvl27 money NULL,
    PriceLvl28 money NULL,
    PriceLvl29 money NULL,
    PriceLvl30 money NULL,
    ProductInactive bit NOT NULL DEFAULT 0,
    ProductWeightBased bit NOT NULL DEFAULT 0,
    ProductEANBarcode bigint NULL,
    CompanyTypeID smallint NULL,
    CyhperType varchar(50) NULL,
    ProductAccountingCode varchar(50) NULL,
    ProductTax bit NULL,
    ProductLocationID int NULL,
    ProductWeight decimal(12, 3) NULL,
    ProductTypeOrder varchar(50) NULL,
    ProductAreaID int NULL,
    SpecieCode smallint NULL,
    ProductGroupID int NULL,
    ProductCost money NULL,
    ProductCustomText1 varchar(255) NULL,
    ProductCustomText2 varchar(255) NULL,
    ProductCustomText3 varchar(255) NULL,
    ProductCustomText4 varchar(255) NULL,
    ProductCustomText5 varchar(255) NULL,
    ProductCustomerCode varchar(50) NULL,
    ProductOrderWarn bit NULL,
    ProductBrandName varchar(100) NULL,
    ProductReplacementCode1 varchar(50) NULL,
    ProductReplacementCode2 varchar(50) NULL
)
GO
CREATE TABLE [ProductType] (
    ProductTypeID int IDENTITY(1, 1) NOT NULL PRIMARY KEY,
    ProductType varchar(100) NULL
)
GO
CREATE TABLE [ProductPackaging] (
    ProductPackagingID int IDENTITY(1, 1) NOT NULL PRIMARY KEY,
    ProductPackaging varchar(100) NULL
)
GO
CREATE TABLE [ProductGroup] (
    ProductGroupID int IDENTITY(1, 1) NOT NULL PRIMARY KEY,
    ProductGroupDescription varchar(100) NULL,
    ProductGroupActive bit NULL
)
GO
CREATE TABLE [CompanyType] (
    CompanyTypeID smallint IDENTITY(1, 1) NOT NULL PRIMARY KEY,
    CompanyTypeDesc varchar(100) NULL,
    CompanyTypeInactive bit NULL
)
GO
CREATE TABLE [Cypher] (
    CyhperType varchar(50) NOT NULL
)
GO
CREATE TABLE [Specie] (
    SpecieCode smallint IDENTITY(1, 1) NOT NULL PRIMARY KEY,
    SpecieDescription varchar(100) NULL,
    SpecieActive bit NULL
)
GO
CREATE TABLE [Orders] (
    OrderID int IDENTITY(1, 1) NOT NULL PRIMARY KEY,
    EmployeeID int NULL,
    CompanyID int NULL,
    OrderedDate datetime NULL,
    OrderCheckoutDate datetime NULL,
    OrderNo varchar(50) NULL,
    OrderInstructions varchar(1000) NULL,
    OrderNote varchar(1000) NULL,
    OrderPackaged bit NULL,
    OrderPickup bit NULL,
    OrderHalfPackaged bit NULL,
    OrderDelivery bit NULL,
    OrderExported bit NULL,
    OrderReady bit NULL,
    OrderInactive bit NULL,
    OrderHookCount int NULL,
    OrderCartonCount int NULL,
    OrderAccountID int NULL,
    OrderSlip bit NULL,
    OrderLockDateTime datetime NULL,
    OrderLocked bit NULL
)
GO
CREATE TABLE [OrdersDetails] (
    OrderID int NOT NULL,
    ProductID int NOT NULL,
    OrderItemType varchar(50) NULL,
    ItemUnitPrice money NULL,
    ItemQuantity decimal(12, 3) NULL,
    OrderItemWeight decimal(12, 3) NULL,
    OrderItemQuantity decimal(12, 3) NULL,
    ProductPick bit NULL,
    PriceChangeReason varchar(255) NULL,
    OrderItemWeightBased bit NULL,
    InPickingList bit NULL,
    OrderItemNote varchar(255) NULL,
    OrderDetailsID int NULL,
    OrderItemPickInfo varchar(255) NULL
)
GO
CREATE TABLE [Company] (
    CompanyID int IDENTITY(1, 1) NOT NULL PRIMARY KEY,
    CompanyName varchar(100) NULL,
    CompanyAddress varchar(255) NULL,
    StateID int NULL,
    SuburbID int NULL
)
GO
CREATE TABLE [CompanyContact] (
    CompanyID int NOT NULL,
    CompanyContactFirstName varchar(50) NULL,
    CompanyContactLastName varchar(50) NULL
)
GO
CREATE TABLE [State] (
    StateID int IDENTITY(1, 1) NOT NULL PRIMARY KEY,
    StateName varchar(50) NULL
)
GO
CREATE TABLE [Suburb] (
    SuburbID int IDENTITY(1, 1) NOT NULL PRIMARY KEY,
    SuburbName varchar(100) NULL,
    SuburbPostcode varchar(10) NULL
)
GO
CREATE TABLE [GiftCard] (
    GiftCardID int IDENTITY(1, 1) NOT NULL PRIMARY KEY,
    Code varchar(50) NOT NULL,
    Created datetime NOT NULL,
    Activated datetime NULL,
    InitialValue money NULL,
    CurrentValue money NULL,
    Active bit NOT NULL DEFAULT 0,
    Expiry datetime NULL
)
GO
CREATE TABLE [GiftCardLog] (
    GiftCardLogID uniqueidentifier NOT NULL PRIMARY KEY,
    GiftCardID int NOT NULL,
    Operation varchar(20) NOT NULL,
    AmountAdded money NULL,
    AmountDeducted money NULL,
    NewBalance money NULL,
    SiteName nvarchar(100) NULL
)
GO
