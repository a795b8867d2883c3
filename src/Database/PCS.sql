-- Database PCS (setting ConnectionString): the plant control system's tables, as the web service
-- uses them. No data rows: CONFIG values, MSA reference tables and products are the plant's data.

CREATE TABLE [CONFIG] (
    fldConfigKey varchar(100) NOT NULL PRIMARY KEY,
    fldConfigValue varchar(500) NULL,
    ConfigDescription varchar(500) NULL
)
GO
CREATE TABLE [KILL] (
    fldKillNumber bigint NOT NULL PRIMARY KEY,
    fldKillNLISNo varchar(50) NULL,
    fldKillDate datetime NULL,
    fldKillWeight decimal(10, 2) NULL,
    fldKillFatScore int NULL,
    fldOperatorCode int NULL,
    fldKillNLISExported bit NULL,
    fldRFID varchar(50) NULL,
    fldGradeCode varchar(20) NULL,
    fldBruiseRight varchar(20) NULL,
    fldBruiseLeft varchar(20) NULL,
    fldBodyNo int NULL,
    fldMSAOSS int NULL,
    fldMSAFatDist bit NULL,
    fldMSAHumpHeight int NULL,
    fldMSADNABarcode varchar(50) NULL,
    fldMSAMeatColour varchar(5) NULL,
    fldMSAPHU decimal(5, 2) NULL,
    fldMSAAUSMB decimal(8, 2) NULL,
    fldMSAMB int NULL,
    fldKillTrim varchar(20) NULL,
    fldKillDentition int NULL,
    fldKillNote varchar(255) NULL,
    fldPriceAdjust decimal(10, 2) NULL,
    fldMuscleScore varchar(5) NULL,
    fldLotID int NULL,
    fldKillRightSideWeight decimal(10, 2) NULL,
    fldKillLeftSideWeight decimal(10, 2) NULL,
    fldMSABoningGroup varchar(5) NULL,
    fldEarTag varchar(50) NULL,
    fldKillNLISUploadNo varchar(50) NULL,
    fldKillLeftCondemedReason varchar(255) NULL,
    fldKillLeftCondemed bit NULL,
    fldKillRightCondemedReason varchar(255) NULL,
    fldKillRightCondemed bit NULL,
    fldKillTailtag varchar(50) NULL,
    fldKillTareWeight decimal(10, 2) NULL,
    fldKillDataModified datetime NULL,
    fldMSAGradeCode int NULL,
    fldMSARib int NULL,
    fldMSARibFat decimal(6, 2) NULL,
    fldMSAEMA int NULL,
    fldMSAFatColour int NULL,
    fldMSALoinTemp decimal(5, 2) NULL,
    fldMSAGrader varchar(20) NULL,
    fldKillSex varchar(1) NULL,
    fldMSAChainNo int NULL,
    fldMSAHidePullerDamage int NULL,
    fldMSAFailMisc int NULL,
    fldMSAButtShape varchar(5) NULL,
    fldMSAWeightClass varchar(5) NULL,
    fldMSAIndex decimal(8, 2) NULL,
    fldMSAFatClass varchar(5) NULL,
    fldKillDamageNote varchar(255) NULL,
    fldKillDestinationID int NULL,
    fldKillLiveWgt decimal(10, 2) NULL,
    KillRFIDRight varchar(50) NULL,
    KillRFIDLeft varchar(50) NULL
)
GO
CREATE TABLE [LOT] (
    fldLotID int IDENTITY(1, 1) NOT NULL PRIMARY KEY,
    fldLotNumber int NULL,
    fldDate datetime NULL,
    fldProcessorID int NULL,
    fldProducerID int NULL,
    fldLotServiceKill bit NULL,
    fldMSANo varchar(20) NULL,
    fldMSABreedPerc int NULL,
    fldMSAHGPStatus bit NULL,
    fldMSARinseFlush bit NULL,
    fldMSAMilkFedVealer bit NULL,
    fldMSAHungMethod varchar(2) NULL,
    fldMSASaleyard bit NULL
)
GO
CREATE TABLE [OPERATOR] (
    fldOperatorCode int NOT NULL PRIMARY KEY,
    fldOperatorMSAGraderCode varchar(20) NULL
)
GO
CREATE TABLE [GRADE] (
    fldGradeCode varchar(20) NOT NULL PRIMARY KEY,
    fldSexCode varchar(1) NULL
)
GO
CREATE TABLE [PRODUCER] (
    fldProducerID int NOT NULL PRIMARY KEY,
    fldProducerMSALicenseNumber int NULL
)
GO
CREATE TABLE [PROCESSOR] (
    fldProcessorID int NOT NULL PRIMARY KEY
)
GO
CREATE TABLE [PRODUCT] (
    fldProductCode varchar(15) NOT NULL PRIMARY KEY,
    fldProductEANBarcode bigint NULL,
    fldProductLevel decimal(12, 3) NOT NULL DEFAULT 0,
    fldProductLevelWeight decimal(12, 3) NOT NULL DEFAULT 0
)
GO
CREATE TABLE [PRODUCTSUB] (
    fldProductCode2 varchar(15) NOT NULL,
    fldPackageCodeSub varchar(20) NOT NULL,
    fldProductEANBarcode2 bigint NULL
)
GO
CREATE TABLE [PRODUCTEXPIRY] (
    fldProductCode varchar(15) NOT NULL,
    fldProductFresh bit NOT NULL,
    fldPackageCode varchar(20) NOT NULL,
    fldProductBestBeforeOffset int NOT NULL
)
GO
CREATE TABLE [TRANSACTION] (
    fldTransactionID bigint IDENTITY(1, 1) NOT NULL PRIMARY KEY,
    fldProductCode varchar(15) NULL,
    fldProductEANBarcode bigint NULL,
    fldGradeCode varchar(20) NULL,
    fldProductFresh bit NULL,
    fldPackageCode varchar(20) NULL,
    fldTransactionDateTime datetime NULL,
    fldProductBestBeforeOffset int NULL,
    fldTransactionExpiryDate datetime NULL,
    fldTransactionPieces int NULL,
    fldTransactionNetWeight money NULL,
    fldTransactionExport bit NULL,
    fldOperatorCode int NULL,
    fldTransactionCarton bit NULL,
    fldBatchID int NULL
)
GO
CREATE TABLE [PALLET] (
    fldPalletID int IDENTITY(1, 1) NOT NULL PRIMARY KEY,
    fldPalletDateTime datetime NULL,
    fldPalletProductCode varchar(15) NULL,
    fldPalletQuantity int NULL,
    fldPalletWeight decimal(12, 3) NULL,
    fldPalletState int NULL,
    fldOperatorCode int NULL,
    fldPalletUsedBy datetime NULL
)
GO
CREATE TABLE [PalletDetails] (
    fldPalletID int NOT NULL,
    fldTransactionID bigint NOT NULL
)
GO
CREATE TABLE [DELIVERY] (
    fldDeliveryID int IDENTITY(1, 1) NOT NULL PRIMARY KEY,
    fldDeliveryTruckRegNo varchar(20) NULL,
    fldOperatorCode int NULL,
    fldCustomerID int NULL,
    fldDeliveryNote varchar(255) NULL,
    fldDeliveryDespatchDate datetime NULL
)
GO
CREATE TABLE [DELIVERYITEMS] (
    ID int NOT NULL,
    fldDeliveryID int NOT NULL
)
GO
CREATE TABLE [CUSTOMER] (
    fldCustomerID int IDENTITY(1, 1) NOT NULL PRIMARY KEY,
    fldCustomerName varchar(100) NULL
)
GO
CREATE TABLE [GoodsReceived] (
    fldGoodsReceivedID int IDENTITY(1, 1) NOT NULL PRIMARY KEY,
    fldGoodsReceivedDate datetime NULL,
    fldOperatorCode int NULL,
    fldGoodsReceivedNote varchar(255) NULL,
    fldGoodsReceivedSupplierName varchar(100) NULL,
    fldGoodsReceivedOrderNo varchar(50) NULL,
    fldGoodsReceivedProcessed bit NOT NULL DEFAULT 0
)
GO
CREATE TABLE [GoodsReceivedDetails] (
    fldGoodsReceivedID int NOT NULL,
    fldProductCode varchar(15) NULL,
    fldGoodsReceivedWeight decimal(12, 3) NULL,
    fldGoodsReceivedQty decimal(12, 3) NULL
)
GO
CREATE TABLE [GoodsDespatched] (
    fldGoodsDespatchedID int IDENTITY(1, 1) NOT NULL PRIMARY KEY,
    fldGoodsDespatchedDate datetime NULL,
    fldOperatorCode int NULL,
    fldGoodsDespatchedNote varchar(255) NULL,
    fldGoodsDespatchedCustomerName varchar(100) NULL,
    fldGoodsDespatchedOrderNo varchar(50) NULL,
    fldGoodsDespatchedProcessed bit NOT NULL DEFAULT 0
)
GO
CREATE TABLE [GoodsDespatchedDetails] (
    fldGoodsDespatchedID int NOT NULL,
    fldProductCode varchar(15) NULL,
    fldGoodsDespatchedWeight decimal(12, 3) NULL,
    fldGoodsDespatchedQty decimal(12, 3) NULL
)
GO
CREATE TABLE [SubOperation] (
    fldSubOperationID int IDENTITY(1, 1) NOT NULL PRIMARY KEY,
    fldSubOperationDate datetime NULL,
    fldSubOperationProductEAN bigint NULL,
    fldSubOperationWeight decimal(12, 3) NULL,
    fldSubOperationCount decimal(12, 3) NULL,
    fldSubOperationProcessed bit NOT NULL DEFAULT 0
)
GO
CREATE TABLE [NLISExceptions] (
    fldNLISExceptionRFID varchar(50) NOT NULL,
    fldNLISExceptionStatusCode varchar(20) NULL,
    fldNLISExceptionProgramCode varchar(20) NULL
)
GO
CREATE TABLE [NLISTesting] (
    fldNLISTestingstatusCode varchar(20) NOT NULL,
    fldNLISTestingProgram varchar(20) NOT NULL,
    fldNLISTestingAction varchar(255) NULL,
    fldNLISTestingInstructions varchar(1000) NULL
)
GO
CREATE TABLE [KNOCKINGBOX] (
    fldKnockingBoxRFID varchar(50) NULL,
    fldKnockingBoxSex varchar(10) NULL,
    fldKnockingBoxDentition int NULL,
    fldKnockingBoxEarTag varchar(50) NULL,
    fldKnockingBoxNotes varchar(255) NULL,
    fldKnockingBoxProcessed bit NULL,
    fldNLISException bit NULL,
    fldNLISTestingAction varchar(255) NULL,
    fldNLISTestingInstructions varchar(1000) NULL,
    fldKnockingBoxDateTime datetime NULL
)
GO
CREATE TABLE [LOG] (
    fldLogDescription varchar(1000) NULL,
    fldLogTypeID int NULL,
    fldOperatorCode int NULL,
    fldLogDateTime datetime NULL
)
GO
-- The download agent reads these five whole; the web service names none of their columns.
CREATE TABLE [SPECIE] (
    fldSpecieCode int NOT NULL PRIMARY KEY
)
GO
CREATE TABLE [AGENT] (
    fldAgentID int NOT NULL PRIMARY KEY
)
GO
CREATE TABLE [GRADEFED] (
    fldGradeFedID int NOT NULL PRIMARY KEY
)
GO
CREATE TABLE [HIDECOMPANY] (
    fldHideCompanyID int NOT NULL PRIMARY KEY
)
GO
CREATE TABLE [PRICING] (
    fldPricingID int NOT NULL PRIMARY KEY
)
GO
CREATE TABLE [MSAMUSCLE] (
    fldMSAMuscleIndex int NOT NULL PRIMARY KEY,
    fldMSAMuscleCode varchar(10) NOT NULL,
    fldMSAMuscleATH float NULL,
    fldMSAMuscleTCH float NULL,
    fldMSAMuscleTSH float NULL,
    fldMSAMuscleTLH float NULL,
    fldMSAMuscleTXH float NULL,
    fldMSAMuscleATA float NULL,
    fldMSAMuscleTCA float NULL,
    fldMSAMuscleTSA float NULL,
    fldMSAMuscleTLA float NULL,
    fldMSAMuscleTXA float NULL,
    fldMSAMuscleEPBI float NULL,
    fldMSAMuscleUOSS float NULL,
    fldMSAMuscleUMB float NULL,
    fldMSAMuscleSEX float NULL,
    fldMSAMuscleMFV float NULL,
    fldMSAMuscleHGPC float NULL,
    fldMSAMuscleBaseGRL float NULL,
    fldMSAMuscleBaseRST float NULL,
    fldMSAMuscleBaseSFR float NULL,
    fldMSAMuscleBaseTSL float NULL,
    fldMSAMuscleBaseSCT float NULL,
    fldMSAMuscleBaseCRN float NULL,
    fldMSAMuscleBaseSSB float NULL,
    fldMSAMuscleBaseYAK float NULL
)
GO
CREATE TABLE [MSAUOSS] (
    fldMSAUOSS int NOT NULL,
    fldMSAOSSC float NOT NULL
)
GO
CREATE TABLE [MSAADJDAYS] (
    fldMSAAdjValue float NOT NULL
)
GO
CREATE TABLE [MSABONING] (
    fldMSABoningGroupID int NOT NULL PRIMARY KEY,
    fldMSABoningGroupMCMin int NULL,
    fldMSABoningGroupMCMax int NULL,
    fldMSABoningGroupFCMin int NULL,
    fldMSABoningGroupFCMax int NULL,
    fldMSABoningGroupPHMin decimal(5, 2) NULL,
    fldMSABoningGroupPHMax decimal(5, 2) NULL,
    fldMSABoningGroupRFTMin decimal(6, 2) NULL,
    fldMSABoningGroupRFTMax decimal(6, 2) NULL,
    fldMSABoningGroupOSSMin int NULL,
    fldMSABoningGroupOSSMax int NULL,
    fldMSABoningGroupMinWeight decimal(10, 2) NULL,
    fldMSABoningGroupMaxWeight decimal(10, 2) NULL,
    fldMSABoningGroupEMAMin int NULL,
    fldMSABoningGroupEMAMAx int NULL,
    fldMSABoningGroupLoinTempMin decimal(5, 2) NULL,
    fldMSABoningGroupLoinTempMax decimal(5, 2) NULL
)
GO
-- CheckMuscleGrade reads the limits of the eight cooking methods by position (columns 3 to 10).
CREATE TABLE [MSABONINGDATA] (
    fldMSABoningGroupID int NOT NULL,
    fldMSAMuscleCode varchar(10) NOT NULL,
    fldMSAMuscleHangType varchar(2) NULL,
    fldMSABoningDataMuscleGRL int NULL,
    fldMSABoningDataMuscleRST int NULL,
    fldMSABoningDataMuscleSFR int NULL,
    fldMSABoningDataMuscleTSL int NULL,
    fldMSABoningDataMuscleSC int NULL,
    fldMSABoningDataMuscleCN int NULL,
    fldMSABoningDataMuscleSSB int NULL,
    fldMSABoningDataMuscleYAK int NULL,
    fldMSABoningDataMuscleSC2 int NULL,
    fldMSABoningDataMuscleSVD int NULL,
    fldMSABoningDataMuscleRSC int NULL,
    fldMSABoningDataMuscleSC1 int NULL,
    fldMSABoningDataMuscleCRN int NULL,
    fldMSABoningDataMuscleActive bit NOT NULL DEFAULT 1,
    fldMSABoningDataMuscleIndex int NULL
)
GO
CREATE TABLE [MSACutCook] (
    MSACutCookID int IDENTITY(1, 1) NOT NULL PRIMARY KEY,
    MSACutCookIndex int NULL,
    AlgorithmVersionNumber varchar(20) NULL,
    VersionDate datetime NULL,
    CutCooks varchar(20) NULL,
    cut varchar(10) NULL,
    cook varchar(10) NULL,
    msgp float NULL,
    mq0 float NULL,
    tl float NULL,
    tx float NULL,
    nhg float NULL,
    atnsc float NULL,
    tznsc float NULL,
    atsc float NULL,
    tzsc float NULL,
    ucb float NULL,
    bpb float NULL,
    fsx float NULL,
    xmbb float NULL,
    vbib float NULL,
    xhcwb float NULL,
    iw float NULL,
    hgp float NULL,
    erfb float NULL,
    pHub float NULL,
    mfvb float NULL,
    mapb float NULL,
    sydb float NULL,
    MSACutCookDate datetime NULL,
    MSACutCookIsActive bit NOT NULL DEFAULT 1
)
GO
CREATE TABLE [MSAFilters] (
    MSAFiltersID int IDENTITY(1, 1) NOT NULL PRIMARY KEY,
    MSAFiltersGroupID int NOT NULL,
    MSAFiltersDescription varchar(100) NULL,
    MSAFiltersField varchar(50) NULL,
    MSAFiltersMode varchar(20) NULL,
    MSAFiltersOperator varchar(10) NULL,
    MSAFiltersValue varchar(100) NULL,
    MSAFiltersValueTo varchar(100) NULL,
    MSAFiltersDate datetime NULL,
    MSAFiltersActive bit NULL
)
GO
-- SqlBulkCopy in MSACutCookGrading maps the columns by position.
CREATE TABLE [MSACalc] (
    MSACalcID uniqueidentifier NOT NULL PRIMARY KEY,
    MSACalcIndex int NULL,
    MSACalcGradeMethod int NULL,
    fldKillNumber decimal(18, 0) NULL,
    MSACalcCutCook nvarchar(20) NULL,
    MSACalc0DayStar decimal(9, 2) NULL,
    MSACalcMaxDayStar decimal(9, 2) NULL,
    MSACalcCrossOverDay int NULL,
    MSACalcResult decimal(9, 2) NULL,
    MSACalcDate datetime NULL,
    MSACalcMachine nvarchar(50) NULL,
    MSACalcPCSVersion nvarchar(50) NULL,
    MSACalcOperartor int NULL
)
GO
CREATE TABLE [MSAMasterTestFile] (
    EQSREF int NULL,
    TBC varchar(10) NULL,
    Sex varchar(1) NULL,
    HGP varchar(1) NULL,
    MFV varchar(1) NULL,
    SaleYard varchar(1) NULL,
    Rinse varchar(1) NULL,
    HSCW decimal(10, 2) NULL,
    Hang varchar(2) NULL,
    HumpCold int NULL,
    OSSCold int NULL,
    MSAMB int NULL,
    P8 decimal(6, 2) NULL,
    PH decimal(5, 2) NULL,
    LoinTEMP decimal(5, 2) NULL,
    DaysAge int NULL,
    BoningGroup varchar(5) NULL
)
GO
-- Called by InsertBoningRoomTransaction in PCSWebServices.ProcessingAndDownloads.vb: saves one carton and
-- returns its new fldTransactionID.
CREATE PROCEDURE InsertBoningRoomTransaction
    @strProductCode varchar(15),
    @lngProductEAN bigint,
    @strGradeCode varchar(20),
    @blnFresh bit,
    @strPackageCode varchar(20),
    @dteDateTime datetime,
    @intOffset varchar(15),
    @dteExpiryDate datetime,
    @intPieces int,
    @sngWeight money,
    @blnExport bit,
    @intOperator int,
    @blnCarton bit
AS
INSERT INTO [TRANSACTION] (fldProductCode, fldProductEANBarcode, fldGradeCode, fldProductFresh, fldPackageCode, fldTransactionDateTime,
    fldProductBestBeforeOffset, fldTransactionExpiryDate, fldTransactionPieces, fldTransactionNetWeight, fldTransactionExport, fldOperatorCode, fldTransactionCarton)
VALUES (@strProductCode, @lngProductEAN, @strGradeCode, @blnFresh, @strPackageCode, @dteDateTime,
    @intOffset, @dteExpiryDate, @intPieces, @sngWeight, @blnExport, @intOperator, @blnCarton)
SELECT SCOPE_IDENTITY() AS fldTransactionID
GO
