-- Schema of the POSInventoryJALLABEXModule database (MariaDB 10.11 / MySQL through MySql.Data).
--
-- Load once into an empty database:  mariadb DBNAME < src/schema.sql
-- The server must run with lower_case_table_names=1: the code spells the same table in
-- different cases (Document / document, UnitLarge / unitlarge ...).
--
-- Conventions
--  * InnoDB throughout: the code runs its writes in transactions.
--  * Every column that is not part of the primary key has a default, because the code's
--    INSERTs name only some columns. Numbers default to 0, texts to '', dates to NULL.
--  * DATE columns are compared with 'yyyy-MM-dd' literals (DocumentDate = ... must match
--    exactly); the *Date columns that hold a time of day are DATETIME.
--  * Rows are keyed as the code addresses them, mostly an ID together with a shop ID.
--  * The ~45 work tables the code creates itself (CREATE TABLE IF NOT EXISTS ...<staffID>)
--    are not here.

SET NAMES utf8mb4;

-- Stock document header; one row per document, keyed by DocumentID + ShopID (the shop that made it).
CREATE TABLE `Document` (
  `DocumentID` INT NOT NULL,
  `ShopID` INT NOT NULL,
  `DocumentTypeID` INT NOT NULL DEFAULT 0,
  `DocumentStatus` INT NOT NULL DEFAULT 0,
  `DocumentYear` INT NOT NULL DEFAULT 0,
  `DocumentMonth` INT NOT NULL DEFAULT 0,
  `DocumentNumber` INT NOT NULL DEFAULT 0,
  `DocumentDate` DATE NULL DEFAULT NULL,
  `DueDate` DATETIME NULL DEFAULT NULL,
  `ProductLevelID` INT NOT NULL DEFAULT 0,
  `ToInvID` INT NOT NULL DEFAULT 0,
  `FromInvID` INT NOT NULL DEFAULT 0,
  `DocumentIDRef` INT NOT NULL DEFAULT 0,
  `DocIDRefShopID` INT NOT NULL DEFAULT 0,
  `DocumentBatchID` INT NOT NULL DEFAULT 0,
  `DocumentBatchShopID` INT NOT NULL DEFAULT 0,
  `FromTemplateID` INT NOT NULL DEFAULT 0,
  `FromTemplateShopID` INT NOT NULL DEFAULT 0,
  `VendorID` INT NOT NULL DEFAULT 0,
  `VendorGroupID` INT NOT NULL DEFAULT 0,
  `VendorShopID` INT NOT NULL DEFAULT 0,
  `TermOfPayment` INT NOT NULL DEFAULT 0,
  `CreditDay` INT NOT NULL DEFAULT 0,
  `VATPercent` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `InvoiceRef` VARCHAR(100) NOT NULL DEFAULT '',
  `Remark` VARCHAR(1000) NOT NULL DEFAULT '',
  `NewSend` TINYINT NOT NULL DEFAULT 0,
  `ReceiveBy` INT NOT NULL DEFAULT 0,
  `InputBy` INT NOT NULL DEFAULT 0,
  `InsertDate` DATETIME NULL DEFAULT NULL,
  `UpdateBy` INT NOT NULL DEFAULT 0,
  `UpdateDate` DATETIME NULL DEFAULT NULL,
  `ApproveBy` INT NOT NULL DEFAULT 0,
  `ApproveDate` DATETIME NULL DEFAULT NULL,
  `VoidBy` INT NOT NULL DEFAULT 0,
  `CancelDate` DATETIME NULL DEFAULT NULL,
  `CurrentAccessStaff` INT NOT NULL DEFAULT 0,
  `AlreadyExportToHQ` TINYINT NOT NULL DEFAULT 0,
  `AlreadyExportToBranch` TINYINT NOT NULL DEFAULT 0,
  `IsUpdateDocDetail` TINYINT NOT NULL DEFAULT 0,
  `LockEditDetail` TINYINT NOT NULL DEFAULT 0,
  `CompareAmountFromType` INT NOT NULL DEFAULT 0,
  `IsSmallUnit` INT NOT NULL DEFAULT 0,
  `InvoicePODate` DATE NULL DEFAULT NULL,
  `InvoicePOTotalPriceBeforeVAT` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `InvoicePOTotalPriceIncludeVAT` DECIMAL(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (`DocumentID`, `ShopID`),
  KEY `DocumentTypeDate` (DocumentTypeID, DocumentDate),
  KEY `ProductLevelDate` (ProductLevelID, DocumentDate),
  KEY `DocumentRef` (DocumentIDRef, DocIDRefShopID),
  KEY `DocumentBatch` (DocumentBatchID, DocumentBatchShopID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Lines of saved documents (ProductUnit = small unit ID, UnitID = chosen large unit ID).
CREATE TABLE `DocDetail` (
  `DocDetailID` INT NOT NULL,
  `DocumentID` INT NOT NULL,
  `ShopID` INT NOT NULL,
  `ProductID` INT NOT NULL DEFAULT 0,
  `ProductUnit` INT NOT NULL DEFAULT 0,
  `ProductAmount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ProductDiscount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ProductDiscountAmount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ProductPricePerUnit` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `MarkUp` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `PricePerUnitBeforeMark` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ProductTax` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ProductTaxType` INT NOT NULL DEFAULT 0,
  `ProductTaxIn` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `UnitID` INT NOT NULL DEFAULT 0,
  `UnitName` VARCHAR(100) NOT NULL DEFAULT '',
  `UnitSmallAmount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ProductNetPrice` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `RequestSmallAmount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `PrepareSmallAmount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `TransferSmallAmount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ROSmallAmount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `DefaultInCompare` TINYINT NOT NULL DEFAULT 0,
  `AdjustLinkGroup` INT NOT NULL DEFAULT 0,
  `SupplierMaterialCode` VARCHAR(50) NOT NULL DEFAULT '',
  `DeliveryCost` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `DeliveryCost2` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ReferenceNetPrice` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ReferenceProductTax` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ExtraValue1` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ExtraValue2` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ExtraValue3` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ExtraValue4` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ExtraValue5` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ExtraText1` VARCHAR(255) NOT NULL DEFAULT '',
  `ExtraText2` VARCHAR(255) NOT NULL DEFAULT '',
  `ExtraText3` VARCHAR(255) NOT NULL DEFAULT '',
  `ExtraText4` VARCHAR(255) NOT NULL DEFAULT '',
  `ExtraText5` VARCHAR(255) NOT NULL DEFAULT '',
  PRIMARY KEY (`DocDetailID`, `DocumentID`, `ShopID`),
  KEY `DocumentLine` (DocumentID, ShopID),
  KEY `Product` (ProductID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Lines of documents still being edited; same layout as DocDetail without AdjustLinkGroup.
CREATE TABLE `DocDetailTemp` (
  `DocDetailID` INT NOT NULL,
  `DocumentID` INT NOT NULL,
  `ShopID` INT NOT NULL,
  `ProductID` INT NOT NULL DEFAULT 0,
  `ProductUnit` INT NOT NULL DEFAULT 0,
  `ProductAmount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ProductDiscount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ProductDiscountAmount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ProductPricePerUnit` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `MarkUp` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `PricePerUnitBeforeMark` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ProductTax` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ProductTaxType` INT NOT NULL DEFAULT 0,
  `ProductTaxIn` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `UnitID` INT NOT NULL DEFAULT 0,
  `UnitName` VARCHAR(100) NOT NULL DEFAULT '',
  `UnitSmallAmount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ProductNetPrice` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `RequestSmallAmount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `PrepareSmallAmount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `TransferSmallAmount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ROSmallAmount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `DefaultInCompare` TINYINT NOT NULL DEFAULT 0,
  `SupplierMaterialCode` VARCHAR(50) NOT NULL DEFAULT '',
  `DeliveryCost` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `DeliveryCost2` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ReferenceNetPrice` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ReferenceProductTax` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ExtraValue1` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ExtraValue2` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ExtraValue3` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ExtraValue4` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ExtraValue5` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ExtraText1` VARCHAR(255) NOT NULL DEFAULT '',
  `ExtraText2` VARCHAR(255) NOT NULL DEFAULT '',
  `ExtraText3` VARCHAR(255) NOT NULL DEFAULT '',
  `ExtraText4` VARCHAR(255) NOT NULL DEFAULT '',
  `ExtraText5` VARCHAR(255) NOT NULL DEFAULT '',
  PRIMARY KEY (`DocDetailID`, `DocumentID`, `ShopID`),
  KEY `DocumentLine` (DocumentID, ShopID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Batch of documents (request -> prepare -> transfer, PO from batch).
CREATE TABLE `DocumentBatch` (
  `DocumentBatchID` INT NOT NULL,
  `ShopID` INT NOT NULL,
  `BatchTypeID` INT NOT NULL DEFAULT 0,
  `BatchStatus` INT NOT NULL DEFAULT 0,
  `BatchYear` INT NOT NULL DEFAULT 0,
  `BatchMonth` INT NOT NULL DEFAULT 0,
  `BatchNumber` INT NOT NULL DEFAULT 0,
  `BatchDate` DATE NULL DEFAULT NULL,
  `BatchDueDate` DATETIME NULL DEFAULT NULL,
  `BatchInvID` INT NOT NULL DEFAULT 0,
  `BatchName` VARCHAR(200) NOT NULL DEFAULT '',
  `BatchNote` VARCHAR(1000) NOT NULL DEFAULT '',
  `BatchRefID` INT NOT NULL DEFAULT 0,
  `BatchRefShopID` INT NOT NULL DEFAULT 0,
  `InputBy` INT NOT NULL DEFAULT 0,
  `InsertDate` DATETIME NULL DEFAULT NULL,
  `UpdateBy` INT NOT NULL DEFAULT 0,
  `UpdateDate` DATETIME NULL DEFAULT NULL,
  `ApproveBy` INT NOT NULL DEFAULT 0,
  `ApproveDate` DATETIME NULL DEFAULT NULL,
  `VoidBy` INT NOT NULL DEFAULT 0,
  `CancelDate` DATETIME NULL DEFAULT NULL,
  `CurrentAccessStaff` INT NOT NULL DEFAULT 0,
  `AlreadyProcess` TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (`DocumentBatchID`, `ShopID`),
  KEY `BatchRef` (BatchRefID, BatchRefShopID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Which batches a batch was made from.
CREATE TABLE `DocumentBatchLink` (
  `BatchID` INT NOT NULL,
  `BatchShopID` INT NOT NULL,
  `ReferenceFromBatchID` INT NOT NULL,
  `ReferenceFromBatchShopID` INT NOT NULL,
  `BatchTypeID` INT NOT NULL DEFAULT 0,
  `ReferenceBatchTypeID` INT NOT NULL DEFAULT 0,
  `IsAlreadyCancel` TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (`BatchID`, `BatchShopID`, `ReferenceFromBatchID`, `ReferenceFromBatchShopID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Material totals per destination inventory of a batch.
CREATE TABLE `DocumentBatchSummaryMaterialByShop` (
  `BatchID` INT NOT NULL,
  `BatchShopID` INT NOT NULL,
  `ToInventoryID` INT NOT NULL,
  `MaterialID` INT NOT NULL,
  `FromBatchType` INT NOT NULL DEFAULT 0,
  `MaterialSmallAmount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `RequestSmallAmount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `PrepareSmallAmount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `TransferSmallAmount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ROSmallAmount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (`BatchID`, `BatchShopID`, `ToInventoryID`, `MaterialID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Documents made from several source documents.
CREATE TABLE `DocumentMultipleLink` (
  `DocumentID` INT NOT NULL,
  `ShopID` INT NOT NULL,
  `ReferenceFromDocumentID` INT NOT NULL,
  `ReferenceFromShopID` INT NOT NULL,
  `DocumentTypeID` INT NOT NULL DEFAULT 0,
  `ReferenceDocumentTypeID` INT NOT NULL DEFAULT 0,
  PRIMARY KEY (`DocumentID`, `ShopID`, `ReferenceFromDocumentID`, `ReferenceFromShopID`),
  KEY `ReferenceFrom` (ReferenceFromDocumentID, ReferenceFromShopID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Diagnostic log written by InsertDocumentDBLog.
CREATE TABLE `DocumentDBLog` (
  `LogID` INT NOT NULL AUTO_INCREMENT,
  `ThreadID` INT NOT NULL DEFAULT 0,
  `LogDetail` TEXT NULL,
  `LogDateTime` DATETIME NULL DEFAULT NULL,
  `LogTimeMillisec` VARCHAR(30) NOT NULL DEFAULT '',
  PRIMARY KEY (`LogID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Document type names and stock movement, per shop, computer and language.
CREATE TABLE `DocumentType` (
  `DocumentTypeID` INT NOT NULL,
  `ShopID` INT NOT NULL,
  `ComputerID` INT NOT NULL,
  `LangID` INT NOT NULL,
  `DocumentTypeName` VARCHAR(200) NOT NULL DEFAULT '',
  `DocumentTypeHeader` VARCHAR(20) NOT NULL DEFAULT '',
  `MovementInStock` TINYINT NOT NULL DEFAULT 0,
  `IsAddReduceDoc` TINYINT NOT NULL DEFAULT 0,
  `ShowOnSearch` TINYINT NOT NULL DEFAULT 0,
  `Deleted` TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (`DocumentTypeID`, `ShopID`, `ComputerID`, `LangID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Form and behaviour of each document type (DocumentFormID 1..14, see Document_Data.GetComeFromAndGoToDocumentTypeIDAndDocumentForm).
CREATE TABLE `DocumentTypeProperty` (
  `DocumentTypeID` INT NOT NULL,
  `DocumentFormID` INT NOT NULL DEFAULT 0,
  `ComeFromDocumentTypeID` INT NOT NULL DEFAULT 0,
  `GoToDocumentTypeID` INT NOT NULL DEFAULT 0,
  `Description` VARCHAR(200) NOT NULL DEFAULT '',
  `MaterialGroupTypeAvailable` VARCHAR(100) NOT NULL DEFAULT '',
  `IsUseCompareForm` TINYINT NOT NULL DEFAULT 0,
  `DefaultPriceType` INT NOT NULL DEFAULT 1,
  `DefaultPriceFromToInvID` INT NOT NULL DEFAULT 0,
  `CanEditOnlyAmount` INT NOT NULL DEFAULT 0,
  `NewDocumentOnlyFromTemplate` INT NOT NULL DEFAULT 0,
  `DisplayLastOrderAmountInDocDetail` TINYINT NOT NULL DEFAULT 0,
  `CanReceiveAmountUpToPercent` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `YieldDocumentTypeWhenApproveRODocument` INT NULL DEFAULT NULL,
  `CheckStockWhenApprovePrefinish` TINYINT NOT NULL DEFAULT 0,
  `HasOrderAmountDocumentForPrefinish` TINYINT NOT NULL DEFAULT 0,
  `DocumentDateAsCurrentDateWhenApprove` TINYINT NOT NULL DEFAULT 0,
  `RefreshCurrentStockWhenLoadDocument` TINYINT NOT NULL DEFAULT 0,
  `PrintFormFileName_Lang1` VARCHAR(200) NOT NULL DEFAULT '',
  `PrintFormFileName_Lang2` VARCHAR(200) NOT NULL DEFAULT '',
  `PrintCompareFormFileName_Lang1` VARCHAR(200) NOT NULL DEFAULT '',
  `PrintCompareFormFileName_Lang2` VARCHAR(200) NOT NULL DEFAULT '',
  PRIMARY KEY (`DocumentTypeID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Document types whose movements count in the stock check.
CREATE TABLE `DocumentTypeGroupValue` (
  `DocumentTypeID` INT NOT NULL,
  PRIMARY KEY (`DocumentTypeID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Adjust document type used for a main document type.
CREATE TABLE `AdjustDocumentTypeReference` (
  `DocumentTypeID` INT NOT NULL,
  `AdjustDocumentTypeID` INT NOT NULL DEFAULT 0,
  PRIMARY KEY (`DocumentTypeID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Settings of a transfer group (request / prepare / transfer / RO types).
CREATE TABLE `DocumentTypeTransferGroupProperty` (
  `TransferGroupID` INT NOT NULL,
  `RequestDocumentTypeID` INT NOT NULL DEFAULT 0,
  `PrepareDocumentTypeID` INT NOT NULL DEFAULT 0,
  `TransferDocumentTypeID` INT NOT NULL DEFAULT 0,
  `ROTransferDocumentTypeID` INT NOT NULL DEFAULT 0,
  `Activated` TINYINT NOT NULL DEFAULT 0,
  `AutoDROWhenApproveTransfer` INT NOT NULL DEFAULT 0,
  `ConvertDROToOnePOWhenApproveTransferBatch` INT NOT NULL DEFAULT 0,
  `AutoCreateTransferBatchWhenApprovePrepareBatch` INT NOT NULL DEFAULT 0,
  `PrinterNameForAutoCreateRequestBatch` VARCHAR(200) NOT NULL DEFAULT '',
  `RemoveZeroAmountMaterialWhenApproveBatch` TINYINT NOT NULL DEFAULT 0,
  `DefaultDeliveryDayForRequestDocument` INT NOT NULL DEFAULT 0,
  `GroupMaterialToOneUnitWhenCreatePrepareDocument` TINYINT NOT NULL DEFAULT 1,
  `OrderSearchDocumentToBachBy` VARCHAR(200) NOT NULL DEFAULT '',
  `OrderSearchRequestDocumentToBatchBy` VARCHAR(200) NOT NULL DEFAULT '',
  `RemoveMaterialFromPrepareWhenRemoveDocumentFromBatch` TINYINT NOT NULL DEFAULT 0,
  `DisplayCurrentStockInMatrix` TINYINT NOT NULL DEFAULT 0,
  `SetMaterialCostTableWhenApproveBatch` INT NOT NULL DEFAULT 0,
  PRIMARY KEY (`TransferGroupID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- PO-from-batch settings (the code falls back to fixed values when no row).
CREATE TABLE `DocumentCreatePOFromBatchSetting` (
  `POID` INT NOT NULL,
  `PODisplayName` VARCHAR(200) NOT NULL DEFAULT '',
  `PODocumentTypeID` INT NOT NULL DEFAULT 0,
  `POFromBatchTypeID` INT NOT NULL DEFAULT 0,
  `RequestDocumentTypeID` INT NOT NULL DEFAULT 0,
  `RequestDocumentInventoryID` INT NOT NULL DEFAULT 0,
  `RequestDocumentToInventoryID` INT NOT NULL DEFAULT 0,
  PRIMARY KEY (`POID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Stock-count-and-request settings (the code falls back to fixed values when no row).
CREATE TABLE `DocumentStockCountRequestSetting` (
  `StockRequestID` INT NOT NULL,
  `StockRequestName` VARCHAR(200) NOT NULL DEFAULT '',
  `StockDocumentTypeID` INT NOT NULL DEFAULT 0,
  `RequestDocumentTypeID` INT NOT NULL DEFAULT 0,
  PRIMARY KEY (`StockRequestID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Inventories that belong to a request setting.
CREATE TABLE `DocumentRequestInventoryGroupSetting` (
  `RequestSettingID` INT NOT NULL,
  `RequestInventoryID` INT NOT NULL,
  PRIMARY KEY (`RequestSettingID`, `RequestInventoryID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Stock count types (StockCountTypeID > 3 are the PO/other counts) and their document type.
CREATE TABLE `StockCountMaterialSetting` (
  `StockCountTypeID` INT NOT NULL,
  `LangID` INT NOT NULL,
  `DocumentTypeID` INT NOT NULL DEFAULT 0,
  PRIMARY KEY (`StockCountTypeID`, `LangID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Document templates.
CREATE TABLE `DocumentTemplate` (
  `TemplateID` INT NOT NULL,
  `TemplateShopID` INT NOT NULL,
  `DocumentTypeID` INT NOT NULL DEFAULT 0,
  `TemplateCode` VARCHAR(50) NOT NULL DEFAULT '',
  `TemplateName` VARCHAR(200) NOT NULL DEFAULT '',
  `TemplateNote` VARCHAR(1000) NOT NULL DEFAULT '',
  `TemplateStatus` INT NOT NULL DEFAULT 0,
  `VendorID` INT NOT NULL DEFAULT 0,
  `DefaultTaxType` INT NOT NULL DEFAULT 0,
  `FromDate` DATE NULL DEFAULT NULL,
  `ToDate` DATE NULL DEFAULT NULL,
  `InsertStaffID` INT NOT NULL DEFAULT 0,
  `InsertDate` DATETIME NULL DEFAULT NULL,
  `UpdateStaffID` INT NOT NULL DEFAULT 0,
  `UpdateDate` DATETIME NULL DEFAULT NULL,
  `DeleteStaffID` INT NOT NULL DEFAULT 0,
  `DeleteDate` DATETIME NULL DEFAULT NULL,
  `CurrentAccessStaff` INT NOT NULL DEFAULT 0,
  `LockEditAmount` TINYINT NOT NULL DEFAULT 0,
  `LockEditPrice` TINYINT NOT NULL DEFAULT 0,
  `LockEditVATType` TINYINT NOT NULL DEFAULT 0,
  `LockAddNewDocDetail` TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (`TemplateID`, `TemplateShopID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Lines of document templates.
CREATE TABLE `DocumentTemplateDetail` (
  `TemplateDetailID` INT NOT NULL,
  `TemplateID` INT NOT NULL,
  `TemplateShopID` INT NOT NULL,
  `TemplateDetailOrdering` INT NOT NULL DEFAULT 0,
  `ProductID` INT NOT NULL DEFAULT 0,
  `ProductAmount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ProductDiscount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ProductDiscountAmount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ProductPricePerUnit` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ProductTax` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ProductTaxType` INT NOT NULL DEFAULT 0,
  `MarkUp` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `PricePerUnitBeforeMark` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `UnitName` VARCHAR(100) NOT NULL DEFAULT '',
  `UnitID` INT NOT NULL DEFAULT 0,
  `UnitSmallID` INT NOT NULL DEFAULT 0,
  `UnitSmallAmount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ProductNetPrice` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `SupplierMaterialCode` VARCHAR(50) NOT NULL DEFAULT '',
  `DeliveryCost` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `DeliveryCost2` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ExtraValue1` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ExtraValue2` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ExtraValue3` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ExtraValue4` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ExtraValue5` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `ExtraText1` VARCHAR(255) NOT NULL DEFAULT '',
  `ExtraText2` VARCHAR(255) NOT NULL DEFAULT '',
  `ExtraText3` VARCHAR(255) NOT NULL DEFAULT '',
  `ExtraText4` VARCHAR(255) NOT NULL DEFAULT '',
  `ExtraText5` VARCHAR(255) NOT NULL DEFAULT '',
  PRIMARY KEY (`TemplateDetailID`, `TemplateID`, `TemplateShopID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Document types that use templates.
CREATE TABLE `DocumentTemplateSetting` (
  `DocumentTypeID` INT NOT NULL,
  PRIMARY KEY (`DocumentTypeID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Inventories a template is offered to.
CREATE TABLE `DocumentTemplateShopLink` (
  `TemplateID` INT NOT NULL,
  `TemplateShopID` INT NOT NULL,
  `InventoryID` INT NOT NULL,
  PRIMARY KEY (`TemplateID`, `TemplateShopID`, `InventoryID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Last DocumentID (IsDocumentOrBatch 0) or DocumentBatchID (1) given out per shop; rows are created by the code.
CREATE TABLE `MaxDocumentID` (
  `ShopID` INT NOT NULL,
  `IsDocumentOrBatch` INT NOT NULL,
  `MaxDocumentID` INT NOT NULL DEFAULT 0,
  PRIMARY KEY (`ShopID`, `IsDocumentOrBatch`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Last document/batch number per shop, type, year and month; rows are created by the code.
CREATE TABLE `MaxDocumentNumber` (
  `ShopID` INT NOT NULL,
  `DocType` INT NOT NULL,
  `IsDocumentOrBatch` INT NOT NULL,
  `DocumentYear` INT NOT NULL,
  `DocumentMonth` INT NOT NULL,
  `MaxDocumentNumber` INT NOT NULL DEFAULT 0,
  PRIMARY KEY (`ShopID`, `DocType`, `IsDocumentOrBatch`, `DocumentYear`, `DocumentMonth`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Materials (stock items).
CREATE TABLE `Materials` (
  `MaterialID` INT NOT NULL,
  `MaterialCode` VARCHAR(50) NOT NULL DEFAULT '',
  `MaterialName` VARCHAR(200) NOT NULL DEFAULT '',
  `MaterialBarCode` VARCHAR(50) NOT NULL DEFAULT '',
  `MaterialDeptID` INT NOT NULL DEFAULT 0,
  `MaterialTypeID` INT NOT NULL DEFAULT 1,
  `MaterialTaxType` INT NOT NULL DEFAULT 0,
  `UnitSmallID` INT NOT NULL DEFAULT 0,
  `StoreCode` VARCHAR(50) NULL DEFAULT NULL,
  `MinimumStock` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `MaximumForRefillStock` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `AutoUpdateMaterialPrice` TINYINT NOT NULL DEFAULT 0,
  `AddingFromBranch` TINYINT NOT NULL DEFAULT 0,
  `DailyCount` TINYINT NOT NULL DEFAULT 0,
  `WeeklyCount` TINYINT NOT NULL DEFAULT 0,
  `MonthlyCount` TINYINT NOT NULL DEFAULT 0,
  `POCount` TINYINT NOT NULL DEFAULT 0,
  `Deleted` TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (`MaterialID`),
  KEY `MaterialCode` (MaterialCode)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Material groups.
CREATE TABLE `MaterialGroup` (
  `MaterialGroupID` INT NOT NULL,
  `MaterialGroupCode` VARCHAR(50) NOT NULL DEFAULT '',
  `MaterialGroupName` VARCHAR(200) NOT NULL DEFAULT '',
  `MaterialGroupType` INT NOT NULL DEFAULT 0,
  `MaterialLevelID` INT NOT NULL DEFAULT 0,
  `Deleted` TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (`MaterialGroupID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Material departments.
CREATE TABLE `MaterialDept` (
  `MaterialDeptID` INT NOT NULL,
  `MaterialGroupID` INT NOT NULL DEFAULT 0,
  `MaterialDeptCode` VARCHAR(50) NOT NULL DEFAULT '',
  `MaterialDeptName` VARCHAR(200) NOT NULL DEFAULT '',
  `Deleted` TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (`MaterialDeptID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Large (purchase) units.
CREATE TABLE `UnitLarge` (
  `UnitLargeID` INT NOT NULL,
  `UnitLargeName` VARCHAR(100) NOT NULL DEFAULT '',
  PRIMARY KEY (`UnitLargeID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Small (stock) units.
CREATE TABLE `UnitSmall` (
  `UnitSmallID` INT NOT NULL,
  `UnitSmallName` VARCHAR(100) NOT NULL DEFAULT '',
  PRIMARY KEY (`UnitSmallID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Large unit = UnitSmallRatio / UnitLargeRatio small units.
CREATE TABLE `UnitRatio` (
  `UnitSmallID` INT NOT NULL,
  `UnitLargeID` INT NOT NULL,
  `UnitLargeRatio` DECIMAL(18,4) NOT NULL DEFAULT 1,
  `UnitSmallRatio` DECIMAL(18,4) NOT NULL DEFAULT 1,
  `MaterialUnitRatioCode` VARCHAR(50) NOT NULL DEFAULT '',
  `Deleted` TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (`UnitSmallID`, `UnitLargeID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Components of a prefinish material.
CREATE TABLE `MaterialComponent` (
  `MaterialID` INT NOT NULL,
  `SelMaterialID` INT NOT NULL,
  `MaterialAmount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `PrefinishLargeAmount` DECIMAL(18,4) NOT NULL DEFAULT 1,
  `PrefinishUnitLargeID` INT NOT NULL DEFAULT 0,
  `IsAutoReduceStock` TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (`MaterialID`, `SelMaterialID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Per-inventory refill limits.
CREATE TABLE `MaterialDataOverWrite` (
  `MaterialID` INT NOT NULL,
  `ProductLevelID` INT NOT NULL,
  `MinimumForRefillStock` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `MaximumForRefillStock` DECIMAL(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (`MaterialID`, `ProductLevelID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Default purchase price per small unit, per inventory. UpdateMaterialDefaultPrice reads this primary key (Show Keys): with InventoryID and without SelectUnitLargeID it keeps one row per material and inventory, which GetMaterialDefaultPrice reads by InventoryID.
CREATE TABLE `MaterialDefaultPrice` (
  `MaterialID` INT NOT NULL,
  `InventoryID` INT NOT NULL,
  `SelectUnitLargeID` INT NOT NULL DEFAULT 0,
  `DefaultPrice` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `UnitSmallAmount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `UnitSmallID` INT NOT NULL DEFAULT 0,
  `UnitSmallRatio` DECIMAL(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (`MaterialID`, `InventoryID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Default transfer price per small unit, per source and destination inventory (ToInventoryID 0 = any).
CREATE TABLE `MaterialDefaultTransferPrice` (
  `MaterialID` INT NOT NULL,
  `InventoryID` INT NOT NULL,
  `ToInventoryID` INT NOT NULL,
  `SelectUnitLargeID` INT NOT NULL DEFAULT 0,
  `DefaultPrice` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `UnitSmallAmount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `UnitSmallID` INT NOT NULL DEFAULT 0,
  `UnitSmallRatio` DECIMAL(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (`MaterialID`, `InventoryID`, `ToInventoryID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Last ordered amount per material, document type and inventory.
CREATE TABLE `MaterialLastOrderAmount` (
  `MaterialID` INT NOT NULL,
  `DocumentTypeID` INT NOT NULL,
  `InventoryID` INT NOT NULL,
  `MaterialLastDate` DATE NULL DEFAULT NULL,
  `UnitSmallAmount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `MaterialNetPrice` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `MaterialVAT` DECIMAL(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (`MaterialID`, `DocumentTypeID`, `InventoryID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Cost price groups (date ranges).
CREATE TABLE `MaterialCostGroup` (
  `MaterialCostGroupID` INT NOT NULL,
  `StartDate` DATE NULL DEFAULT NULL,
  `EndDate` DATE NULL DEFAULT NULL,
  PRIMARY KEY (`MaterialCostGroupID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Inventories of a cost price group.
CREATE TABLE `MaterialCostGroupLinkInventory` (
  `MaterialCostGroupID` INT NOT NULL,
  `InventoryID` INT NOT NULL,
  PRIMARY KEY (`MaterialCostGroupID`, `InventoryID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Transfer price groups (date ranges).
CREATE TABLE `MaterialTransferPriceGroup` (
  `MaterialCostGroupID` INT NOT NULL,
  `StartDate` DATE NULL DEFAULT NULL,
  `EndDate` DATE NULL DEFAULT NULL,
  PRIMARY KEY (`MaterialCostGroupID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Inventories of a transfer price group.
CREATE TABLE `MaterialTransferPriceGroupLinkInventory` (
  `MaterialCostGroupID` INT NOT NULL,
  `InventoryID` INT NOT NULL,
  PRIMARY KEY (`MaterialCostGroupID`, `InventoryID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Cost prices of a cost group.
CREATE TABLE `MaterialCostTable` (
  `MaterialCostGroupID` INT NOT NULL,
  `MaterialID` INT NOT NULL,
  `SelectUnitLargeID` INT NOT NULL,
  `MaterialPrice` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `UnitSmallID` INT NOT NULL DEFAULT 0,
  `UnitSmallRatio` DECIMAL(18,4) NOT NULL DEFAULT 1,
  PRIMARY KEY (`MaterialCostGroupID`, `MaterialID`, `SelectUnitLargeID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Transfer prices of a transfer price group.
CREATE TABLE `MaterialTransferPriceTable` (
  `MaterialCostGroupID` INT NOT NULL,
  `MaterialID` INT NOT NULL,
  `SelectUnitLargeID` INT NOT NULL,
  `MaterialPrice` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `UnitSmallID` INT NOT NULL DEFAULT 0,
  `UnitSmallRatio` DECIMAL(18,4) NOT NULL DEFAULT 1,
  PRIMARY KEY (`MaterialCostGroupID`, `MaterialID`, `SelectUnitLargeID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Materials a document type may use, per setting group.
CREATE TABLE `MaterialDocumentTypeSelectSetting` (
  `SettingGroupID` INT NOT NULL,
  `DocumentTypeID` INT NOT NULL,
  `MaterialID` INT NOT NULL,
  PRIMARY KEY (`SettingGroupID`, `DocumentTypeID`, `MaterialID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Setting group of an inventory for material selection.
CREATE TABLE `MaterialDocumentTypeSelectSettingShop` (
  `SettingGroupID` INT NOT NULL,
  `ProductLevelID` INT NOT NULL,
  PRIMARY KEY (`SettingGroupID`, `ProductLevelID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Units a document type may use, per setting group.
CREATE TABLE `MaterialDocumentTypeUnitSetting` (
  `SettingGroupID` INT NOT NULL,
  `DocumentTypeID` INT NOT NULL,
  `MaterialID` INT NOT NULL,
  `SelectUnitLargeID` INT NOT NULL,
  `UnitSmallID` INT NOT NULL DEFAULT 0,
  `IsDefault` TINYINT NOT NULL DEFAULT 0,
  `IsLockPrice` TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (`SettingGroupID`, `DocumentTypeID`, `MaterialID`, `SelectUnitLargeID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Setting group of an inventory for units.
CREATE TABLE `MaterialDocumentTypeUnitSettingShop` (
  `ProductLevelID` INT NOT NULL,
  `SettingGroupID` INT NOT NULL DEFAULT 0,
  PRIMARY KEY (`ProductLevelID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Standard PAR amount of prefinish materials.
CREATE TABLE `MaterialPrefinishStandardPAR` (
  `MaterialID` INT NOT NULL,
  `PARSmallAmount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `SelectUnitLargeID` INT NOT NULL DEFAULT 0,
  `UnitSmallID` INT NOT NULL DEFAULT 0,
  `UnitSmallRatio` DECIMAL(18,4) NOT NULL DEFAULT 1,
  PRIMARY KEY (`MaterialID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Yield of a received material (YieldLargeAmount per ReceiveLargeAmount).
CREATE TABLE `MaterialYieldSetting` (
  `MaterialID` INT NOT NULL,
  `MaterialUnitLargeID` INT NOT NULL DEFAULT 0,
  `ReceiveLargeAmount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `YieldLargeAmount` DECIMAL(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (`MaterialID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Bar code reading settings passed to the bar code parser.
CREATE TABLE `MaterialBarCodeReadingSetting` (
  `SettingID` INT NOT NULL,
  `BarCodePrefix` VARCHAR(50) NOT NULL DEFAULT '',
  `BarCodeLength` INT NOT NULL DEFAULT 0,
  `CodeStart` INT NOT NULL DEFAULT 0,
  `CodeLength` INT NOT NULL DEFAULT 0,
  `AmountStart` INT NOT NULL DEFAULT 0,
  `AmountLength` INT NOT NULL DEFAULT 0,
  `AmountDecimal` INT NOT NULL DEFAULT 0,
  `PriceStart` INT NOT NULL DEFAULT 0,
  `PriceLength` INT NOT NULL DEFAULT 0,
  `PriceDecimal` INT NOT NULL DEFAULT 0,
  PRIMARY KEY (`SettingID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Materials counted in the daily stock count of an inventory.
CREATE TABLE `DailyStockMaterial` (
  `ProductLevelID` INT NOT NULL,
  `ShopID` INT NOT NULL,
  `MaterialID` INT NOT NULL,
  PRIMARY KEY (`ProductLevelID`, `ShopID`, `MaterialID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Materials counted in the weekly stock count of an inventory.
CREATE TABLE `WeeklyStockMaterial` (
  `ProductLevelID` INT NOT NULL,
  `ShopID` INT NOT NULL,
  `MaterialID` INT NOT NULL,
  PRIMARY KEY (`ProductLevelID`, `ShopID`, `MaterialID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Materials counted in the monthly stock count of an inventory.
CREATE TABLE `MonthlyStockMaterial` (
  `ProductLevelID` INT NOT NULL,
  `ShopID` INT NOT NULL,
  `MaterialID` INT NOT NULL,
  PRIMARY KEY (`ProductLevelID`, `ShopID`, `MaterialID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Materials counted in other stock count types.
CREATE TABLE `StockCountMaterial` (
  `StockCountTypeID` INT NOT NULL,
  `ProductLevelID` INT NOT NULL,
  `ShopID` INT NOT NULL,
  `MaterialID` INT NOT NULL,
  PRIMARY KEY (`StockCountTypeID`, `ProductLevelID`, `ShopID`, `MaterialID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Supplier codes mapped to material codes.
CREATE TABLE `MappingSupplierMaterialCode` (
  `SupplierMaterialCode` VARCHAR(50) NOT NULL,
  `Supplier1Code` VARCHAR(50) NOT NULL,
  `MaterialCode` VARCHAR(50) NOT NULL DEFAULT '',
  `Supplier2Code` VARCHAR(50) NOT NULL DEFAULT '',
  `Supplier3Code` VARCHAR(50) NOT NULL DEFAULT '',
  `Supplier4Code` VARCHAR(50) NOT NULL DEFAULT '',
  `Supplier5Code` VARCHAR(50) NOT NULL DEFAULT '',
  `UnitName` VARCHAR(100) NOT NULL DEFAULT '',
  `PackSizeForPurchase` VARCHAR(100) NOT NULL DEFAULT '',
  `Description` VARCHAR(200) NOT NULL DEFAULT '',
  PRIMARY KEY (`SupplierMaterialCode`, `Supplier1Code`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- MAC5 material code of a material and unit.
CREATE TABLE `MaterialMappingForImportExportData` (
  `MaterialID` INT NOT NULL,
  `UnitLargeID` INT NOT NULL,
  `MaterialCodeMapping` VARCHAR(50) NOT NULL DEFAULT '',
  PRIMARY KEY (`MaterialID`, `UnitLargeID`),
  KEY `MaterialCodeMapping` (MaterialCodeMapping)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- MAC5 unit name of a material and unit.
CREATE TABLE `MaterialUnitForImportExportData` (
  `MaterialID` INT NOT NULL,
  `UnitLargeID` INT NOT NULL,
  `UnitName` VARCHAR(100) NOT NULL DEFAULT '',
  PRIMARY KEY (`MaterialID`, `UnitLargeID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- MAC5 unit name of a mapped material code and unit.
CREATE TABLE `MaterialUnitMappingForImportExportData` (
  `MaterialCodeMapping` VARCHAR(50) NOT NULL,
  `UnitLargeID` INT NOT NULL,
  `UnitName` VARCHAR(100) NOT NULL DEFAULT '',
  PRIMARY KEY (`MaterialCodeMapping`, `UnitLargeID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Inventories / shops.
CREATE TABLE `ProductLevel` (
  `ProductLevelID` INT NOT NULL,
  `ProductLevelCode` VARCHAR(50) NOT NULL DEFAULT '',
  `ProductLevelName` VARCHAR(200) NOT NULL DEFAULT '',
  `ProductLevelOrder` INT NOT NULL DEFAULT 0,
  `IsInv` TINYINT NOT NULL DEFAULT 0,
  `IsShop` TINYINT NOT NULL DEFAULT 0,
  `MasterShop` INT NOT NULL DEFAULT 0,
  `MasterShopLink` INT NOT NULL DEFAULT 0,
  `FranchiseType` INT NOT NULL DEFAULT 0,
  `OpenHour` DATETIME NULL DEFAULT NULL,
  `CloseHour` DATETIME NULL DEFAULT NULL,
  `Deleted` TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (`ProductLevelID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Inventories visible from an inventory (a table, not a view).
CREATE TABLE `InventoryView` (
  `ViewFromProductLevelID` INT NOT NULL,
  `InventoryID` INT NOT NULL,
  `InventoryCode` VARCHAR(50) NOT NULL DEFAULT '',
  `InventoryName` VARCHAR(200) NOT NULL DEFAULT '',
  `IPAddress` VARCHAR(100) NOT NULL DEFAULT '',
  `DatabaseName` VARCHAR(100) NOT NULL DEFAULT '',
  PRIMARY KEY (`ViewFromProductLevelID`, `InventoryID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Company data of an inventory (CompanyID = ProductLevelID).
CREATE TABLE `CompanyProfile` (
  `CompanyID` INT NOT NULL,
  `CompanyName` VARCHAR(200) NOT NULL DEFAULT '',
  `CompanyAddress1` VARCHAR(255) NOT NULL DEFAULT '',
  `CompanyAddress2` VARCHAR(255) NOT NULL DEFAULT '',
  `CompanyCity` VARCHAR(100) NOT NULL DEFAULT '',
  `CompanyProvince` INT NOT NULL DEFAULT 0,
  `CompanyZipCode` VARCHAR(20) NOT NULL DEFAULT '',
  `CompanyTelephone` VARCHAR(50) NOT NULL DEFAULT '',
  `CompanyFax` VARCHAR(50) NOT NULL DEFAULT '',
  `CompanyTaxID` VARCHAR(50) NOT NULL DEFAULT '',
  `CompanyVAT` DECIMAL(18,4) NOT NULL DEFAULT 0,
  `AccountingCode` VARCHAR(50) NOT NULL DEFAULT '',
  `DeliveryName` VARCHAR(200) NOT NULL DEFAULT '',
  `DeliveryAddress1` VARCHAR(255) NOT NULL DEFAULT '',
  `DeliveryAddress2` VARCHAR(255) NOT NULL DEFAULT '',
  `DeliveryCity` VARCHAR(100) NOT NULL DEFAULT '',
  `DeliveryProvince` INT NOT NULL DEFAULT 0,
  `DeliveryZipCode` VARCHAR(20) NOT NULL DEFAULT '',
  `DeliveryTelephone` VARCHAR(50) NOT NULL DEFAULT '',
  `DeliveryFax` VARCHAR(50) NOT NULL DEFAULT '',
  PRIMARY KEY (`CompanyID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Accounts for printing a company address.
CREATE TABLE `AccountData` (
  `AccountID` INT NOT NULL,
  `AccountCode` VARCHAR(50) NOT NULL DEFAULT '',
  `AccountName` VARCHAR(200) NOT NULL DEFAULT '',
  `AccountAddress1` VARCHAR(255) NOT NULL DEFAULT '',
  `AccountAddress2` VARCHAR(255) NOT NULL DEFAULT '',
  `AccountCity` VARCHAR(100) NOT NULL DEFAULT '',
  `AccountProvince` INT NOT NULL DEFAULT 0,
  `AccountZipCode` VARCHAR(20) NOT NULL DEFAULT '',
  `AccountTelephone` VARCHAR(50) NOT NULL DEFAULT '',
  `AccountFax` VARCHAR(50) NOT NULL DEFAULT '',
  `AccountTaxID` VARCHAR(50) NOT NULL DEFAULT '',
  `Deleted` TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (`AccountID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Province names per language.
CREATE TABLE `Provinces` (
  `ProvinceID` INT NOT NULL,
  `LangID` INT NOT NULL,
  `ProvinceName` VARCHAR(100) NOT NULL DEFAULT '',
  PRIMARY KEY (`ProvinceID`, `LangID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Terms of payment per language.
CREATE TABLE `TermOfPayment` (
  `TermOfPaymentID` INT NOT NULL,
  `LangID` INT NOT NULL,
  `TermHeader` VARCHAR(200) NOT NULL DEFAULT '',
  PRIMARY KEY (`TermOfPaymentID`, `LangID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Vendor groups.
CREATE TABLE `VendorGroup` (
  `VendorGroupID` INT NOT NULL,
  `ShopID` INT NOT NULL,
  `VendorGroupCode` VARCHAR(50) NOT NULL DEFAULT '',
  `VendorGroupName` VARCHAR(200) NOT NULL DEFAULT '',
  `Deleted` TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (`VendorGroupID`, `ShopID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Vendors.
CREATE TABLE `Vendors` (
  `VendorID` INT NOT NULL,
  `ShopID` INT NOT NULL,
  `VendorGroupID` INT NOT NULL DEFAULT 0,
  `VendorCode` VARCHAR(50) NOT NULL DEFAULT '',
  `VendorName` VARCHAR(200) NOT NULL DEFAULT '',
  `VendorFirstName` VARCHAR(100) NOT NULL DEFAULT '',
  `VendorLastName` VARCHAR(100) NOT NULL DEFAULT '',
  `VendorAddress1` VARCHAR(255) NOT NULL DEFAULT '',
  `VendorAddress2` VARCHAR(255) NOT NULL DEFAULT '',
  `VendorCity` VARCHAR(100) NOT NULL DEFAULT '',
  `VendorProvince` INT NOT NULL DEFAULT 0,
  `VendorZipCode` VARCHAR(20) NOT NULL DEFAULT '',
  `VendorTelephone` VARCHAR(50) NOT NULL DEFAULT '',
  `VendorFax` VARCHAR(50) NOT NULL DEFAULT '',
  `VendorMobile` VARCHAR(50) NOT NULL DEFAULT '',
  `VendorEmail` VARCHAR(100) NOT NULL DEFAULT '',
  `VendorAdditional` VARCHAR(1000) NOT NULL DEFAULT '',
  `VendorTermOfPayment` INT NOT NULL DEFAULT 0,
  `VendorCreditDay` INT NOT NULL DEFAULT 0,
  `DefaultTaxType` INT NOT NULL DEFAULT 0,
  `VendorTaxID` VARCHAR(50) NOT NULL DEFAULT '',
  `VendorCompanyType` INT NOT NULL DEFAULT 0,
  `VendorCompanyBranchNo` VARCHAR(20) NOT NULL DEFAULT '',
  `Deleted` TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (`VendorID`, `ShopID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Staff members.
CREATE TABLE `Staffs` (
  `StaffID` INT NOT NULL,
  `StaffRoleID` INT NOT NULL DEFAULT 0,
  `StaffCode` VARCHAR(50) NOT NULL DEFAULT '',
  `StaffFirstName` VARCHAR(100) NOT NULL DEFAULT '',
  `StaffLastName` VARCHAR(100) NOT NULL DEFAULT '',
  PRIMARY KEY (`StaffID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Permission items.
CREATE TABLE `PermissionItem` (
  `PermissionItemID` INT NOT NULL,
  `PermissionGroupID` INT NOT NULL DEFAULT 0,
  `PermissionItemURL` VARCHAR(255) NOT NULL DEFAULT '',
  PRIMARY KEY (`PermissionItemID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Permissions of a staff role.
CREATE TABLE `StaffPermission` (
  `StaffRoleID` INT NOT NULL,
  `PermissionItemID` INT NOT NULL,
  PRIMARY KEY (`StaffRoleID`, `PermissionItemID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Inventories a staff role may view (ViewType 1..4).
CREATE TABLE `StaffRoleViewInventory` (
  `StaffRoleID` INT NOT NULL,
  `ProductLevelID` INT NOT NULL,
  `ViewType` INT NOT NULL,
  PRIMARY KEY (`StaffRoleID`, `ProductLevelID`, `ViewType`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Inventories a staff role may work in.
CREATE TABLE `StaffRoleAccessInventory` (
  `StaffRoleID` INT NOT NULL,
  `ProductLevelID` INT NOT NULL,
  PRIMARY KEY (`StaffRoleID`, `ProductLevelID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Installation property (HeadOrBranch); no row means HeadOrBranch.Unknown.
CREATE TABLE `Property` (
  `PropertyID` INT NOT NULL,
  `HeadOrBranch` INT NOT NULL DEFAULT 0,
  PRIMARY KEY (`PropertyID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Program settings.
CREATE TABLE `ProgramPropertyValue` (
  `ProgramTypeID` INT NOT NULL,
  `PropertyID` INT NOT NULL,
  `KeyID` INT NOT NULL,
  `PropertyValue` INT NOT NULL DEFAULT 0,
  `PropertyTextValue` TEXT NULL,
  PRIMARY KEY (`ProgramTypeID`, `PropertyID`, `KeyID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Texts shown in each language.
CREATE TABLE `LanguageText` (
  `LangID` INT NOT NULL,
  `TextID` INT NOT NULL,
  `LangText` VARCHAR(500) NOT NULL DEFAULT '',
  PRIMARY KEY (`LangID`, `TextID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Error log.
CREATE TABLE `ErrorLog` (
  `ErrorID` INT NOT NULL AUTO_INCREMENT,
  `ErrorDate` DATETIME NULL DEFAULT NULL,
  `ErrorDetail` TEXT NULL,
  PRIMARY KEY (`ErrorID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;
-- ===========================================================================================
-- Rows the code presumes exist
-- ===========================================================================================

-- Document types of the DOCUMENTTYPE_* constants (Document_Data.vb), for shop 1 (HQINVENTORYID,
-- the DefaultDocShopID), ComputerID 0, languages 1 and 2. Queries join DocumentType on
-- d.ShopID = dt.ShopID, so an installation with documents of other shops copies these rows for
-- each shop, e.g. INSERT INTO DocumentType SELECT DocumentTypeID, <shop>, ComputerID, LangID,
-- DocumentTypeName, DocumentTypeHeader, MovementInStock, IsAddReduceDoc, ShowOnSearch, Deleted
-- FROM DocumentType WHERE ShopID = 1;
-- MovementInStock: +1 brings stock into the document's inventory, -1 takes it out, 0 no move.
INSERT INTO `DocumentType` (DocumentTypeID, ShopID, ComputerID, LangID, DocumentTypeName, DocumentTypeHeader, MovementInStock, IsAddReduceDoc, ShowOnSearch, Deleted) VALUES
(1, 1, 0, 1, 'Purchase Order', 'PO', 0, 0, 1, 0),
(2, 1, 0, 1, 'Receive from Purchase Order', 'RO', 1, 0, 1, 0),
(3, 1, 0, 1, 'Transfer', 'TR', -1, 0, 1, 0),
(6, 1, 0, 1, 'Transfer without Inventory', 'TN', -1, 0, 1, 0),
(7, 1, 0, 1, 'Monthly Stock Count', 'MC', 0, 0, 1, 0),
(8, 1, 0, 1, 'Receipt', 'RC', 1, 0, 1, 0),
(10, 1, 0, 1, 'Transfer Stock', 'TS', 1, 0, 1, 0),
(12, 1, 0, 1, 'Prefinish', 'PF', 0, 0, 1, 0),
(13, 1, 0, 1, 'Reduce Material for Prefinish', 'RP', -1, 0, 1, 0),
(17, 1, 0, 1, 'Request', 'RQ', 0, 0, 1, 0),
(18, 1, 0, 1, 'Daily Stock Count Add', 'DA', 1, 0, 1, 0),
(19, 1, 0, 1, 'Daily Stock Count Reduce', 'DR', -1, 0, 1, 0),
(20, 1, 0, 1, 'Sale', 'SL', -1, 0, 1, 0),
(21, 1, 0, 1, 'Void', 'VD', 1, 0, 1, 0),
(22, 1, 0, 1, 'Monthly Stock Count Add', 'MA', 1, 0, 1, 0),
(23, 1, 0, 1, 'Monthly Stock Count Reduce', 'MR', -1, 0, 1, 0),
(24, 1, 0, 1, 'Daily Stock Count', 'DC', 0, 0, 1, 0),
(25, 1, 0, 1, 'Receive from Transfer', 'RT', 1, 0, 1, 0),
(26, 1, 0, 1, 'Order Amount for Prefinish', 'OP', 0, 0, 1, 0),
(27, 1, 0, 1, 'Add Material for Prefinish', 'AP', 1, 0, 1, 0),
(30, 1, 0, 1, 'Weekly Stock Count', 'WC', 0, 0, 1, 0),
(31, 1, 0, 1, 'Weekly Stock Count Add', 'WA', 1, 0, 1, 0),
(32, 1, 0, 1, 'Weekly Stock Count Reduce', 'WR', -1, 0, 1, 0),
(39, 1, 0, 1, 'Direct Receive', 'DRO', 1, 0, 1, 0),
(40, 1, 0, 1, 'Return to Vendor', 'RV', -1, 0, 1, 0),
(46, 1, 0, 1, 'Transfer with Cost', 'TC', -1, 0, 1, 0),
(47, 1, 0, 1, 'Receive from Transfer with Cost', 'RTC', 1, 0, 1, 0),
(50, 1, 0, 1, 'Adjust Direct Receive', 'ADR', 1, 0, 1, 0),
(53, 1, 0, 1, 'Adjust Transfer Stock Count', 'ATC', 1, 0, 1, 0),
(54, 1, 0, 1, 'Adjust Transfer Stock', 'ATS', -1, 0, 1, 0),
(55, 1, 0, 1, 'Prepare Material', 'PM', 0, 0, 1, 0),
(56, 1, 0, 1, 'Receive and Create PO', 'RCP', 1, 0, 1, 0),
(57, 1, 0, 1, 'Adjust Stock', 'AS', 0, 0, 1, 0),
(58, 1, 0, 1, 'Adjust Stock Add', 'ASA', 1, 0, 1, 0),
(59, 1, 0, 1, 'Adjust Stock Reduce', 'ASR', -1, 0, 1, 0),
(63, 1, 0, 1, 'Purchase Request', 'PRQ', 0, 0, 1, 0),
(64, 1, 0, 1, 'Yield Material', 'YM', 1, 0, 1, 0),
(1000, 1, 0, 1, 'Transfer Bakery', 'TB', -1, 0, 1, 0),
(1002, 1, 0, 1, 'Request Bakery', 'RB', 0, 0, 1, 0),
(1, 1, 0, 2, 'Purchase Order', 'PO', 0, 0, 1, 0),
(2, 1, 0, 2, 'Receive from Purchase Order', 'RO', 1, 0, 1, 0),
(3, 1, 0, 2, 'Transfer', 'TR', -1, 0, 1, 0),
(6, 1, 0, 2, 'Transfer without Inventory', 'TN', -1, 0, 1, 0),
(7, 1, 0, 2, 'Monthly Stock Count', 'MC', 0, 0, 1, 0),
(8, 1, 0, 2, 'Receipt', 'RC', 1, 0, 1, 0),
(10, 1, 0, 2, 'Transfer Stock', 'TS', 1, 0, 1, 0),
(12, 1, 0, 2, 'Prefinish', 'PF', 0, 0, 1, 0),
(13, 1, 0, 2, 'Reduce Material for Prefinish', 'RP', -1, 0, 1, 0),
(17, 1, 0, 2, 'Request', 'RQ', 0, 0, 1, 0),
(18, 1, 0, 2, 'Daily Stock Count Add', 'DA', 1, 0, 1, 0),
(19, 1, 0, 2, 'Daily Stock Count Reduce', 'DR', -1, 0, 1, 0),
(20, 1, 0, 2, 'Sale', 'SL', -1, 0, 1, 0),
(21, 1, 0, 2, 'Void', 'VD', 1, 0, 1, 0),
(22, 1, 0, 2, 'Monthly Stock Count Add', 'MA', 1, 0, 1, 0),
(23, 1, 0, 2, 'Monthly Stock Count Reduce', 'MR', -1, 0, 1, 0),
(24, 1, 0, 2, 'Daily Stock Count', 'DC', 0, 0, 1, 0),
(25, 1, 0, 2, 'Receive from Transfer', 'RT', 1, 0, 1, 0),
(26, 1, 0, 2, 'Order Amount for Prefinish', 'OP', 0, 0, 1, 0),
(27, 1, 0, 2, 'Add Material for Prefinish', 'AP', 1, 0, 1, 0),
(30, 1, 0, 2, 'Weekly Stock Count', 'WC', 0, 0, 1, 0),
(31, 1, 0, 2, 'Weekly Stock Count Add', 'WA', 1, 0, 1, 0),
(32, 1, 0, 2, 'Weekly Stock Count Reduce', 'WR', -1, 0, 1, 0),
(39, 1, 0, 2, 'Direct Receive', 'DRO', 1, 0, 1, 0),
(40, 1, 0, 2, 'Return to Vendor', 'RV', -1, 0, 1, 0),
(46, 1, 0, 2, 'Transfer with Cost', 'TC', -1, 0, 1, 0),
(47, 1, 0, 2, 'Receive from Transfer with Cost', 'RTC', 1, 0, 1, 0),
(50, 1, 0, 2, 'Adjust Direct Receive', 'ADR', 1, 0, 1, 0),
(53, 1, 0, 2, 'Adjust Transfer Stock Count', 'ATC', 1, 0, 1, 0),
(54, 1, 0, 2, 'Adjust Transfer Stock', 'ATS', -1, 0, 1, 0),
(55, 1, 0, 2, 'Prepare Material', 'PM', 0, 0, 1, 0),
(56, 1, 0, 2, 'Receive and Create PO', 'RCP', 1, 0, 1, 0),
(57, 1, 0, 2, 'Adjust Stock', 'AS', 0, 0, 1, 0),
(58, 1, 0, 2, 'Adjust Stock Add', 'ASA', 1, 0, 1, 0),
(59, 1, 0, 2, 'Adjust Stock Reduce', 'ASR', -1, 0, 1, 0),
(63, 1, 0, 2, 'Purchase Request', 'PRQ', 0, 0, 1, 0),
(64, 1, 0, 2, 'Yield Material', 'YM', 1, 0, 1, 0),
(1000, 1, 0, 2, 'Transfer Bakery', 'TB', -1, 0, 1, 0),
(1002, 1, 0, 2, 'Request Bakery', 'RB', 0, 0, 1, 0);

-- Form and linked types of the types the code gives a form (DocumentFormID 1 PO, 2 RO from PO,
-- 3 transfer, 4 request, 5 RO from transfer, 6 transfer with cost, 7 RO from transfer with cost,
-- 8 direct RO, 9 return to vendor, 10 prepare material, 11 prefinish, 12 reduce for prefinish,
-- 13 add for prefinish). ComeFrom/GoTo repeat the fallback of
-- Document_Data.GetComeFromAndGoToDocumentTypeIDAndDocumentForm, which is used when no row exists.
-- YieldDocumentTypeWhenApproveRODocument stays NULL: any other value turns the yield document on.
INSERT INTO `DocumentTypeProperty` (DocumentTypeID, DocumentFormID, ComeFromDocumentTypeID, GoToDocumentTypeID, Description) VALUES
(1, 1, 0, 2, 'Purchase Order'),
(2, 2, 1, 0, 'Receive from Purchase Order'),
(56, 2, 0, 1, 'Receive and Create PO'),
(3, 3, 0, 25, 'Transfer'),
(6, 3, 0, 0, 'Transfer without Inventory'),
(17, 4, 0, 3, 'Request'),
(25, 5, 3, 0, 'Receive from Transfer'),
(46, 6, 0, 47, 'Transfer with Cost'),
(47, 7, 17, 0, 'Receive from Transfer with Cost'),
(39, 8, 0, 0, 'Direct Receive'),
(40, 9, 0, 0, 'Return to Vendor'),
(55, 10, 17, 3, 'Prepare Material'),
(12, 11, 0, 0, 'Prefinish'),
(13, 12, 0, 0, 'Reduce Material for Prefinish'),
(27, 13, 0, 0, 'Add Material for Prefinish');

-- Types whose approved documents count in the stock check before a transfer
-- (InventorySQL.CheckMaterialInStock...: only types listed here are summed, besides type 10).
INSERT INTO `DocumentTypeGroupValue` (DocumentTypeID) VALUES (2), (3), (6), (8), (10), (13), (18), (19), (20), (21), (22), (23), (25), (27), (31), (32), (39), (40), (46), (47), (50), (53), (54), (56), (58), (59), (64), (1000);

-- Adjust documents of a direct RO (DOCUMENTTYPE_DIRECTRO 39 -> DOCUMENTTYPE_ADJUSTDIRECTRO 50).
INSERT INTO `AdjustDocumentTypeReference` (DocumentTypeID, AdjustDocumentTypeID) VALUES (39, 50);
