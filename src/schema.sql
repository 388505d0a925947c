-- The practice database's tables that MPXero reads and writes (MariaDB). GUIDs are CHAR(36).
CREATE TABLE Settings (SettingName VARCHAR(50) PRIMARY KEY, SettingValue VARCHAR(255));
CREATE TABLE Users (UserID INT PRIMARY KEY, UserFirstName VARCHAR(50), UserLastName VARCHAR(50), UserEnabled TINYINT(1) NOT NULL DEFAULT 1, XeroGUID CHAR(36));
CREATE TABLE Client (ClientGUID CHAR(36) PRIMARY KEY, FriendlyClientID INT, FirstName VARCHAR(50), LastName VARCHAR(50), EmailAddress VARCHAR(100), XeroGUID CHAR(36));
CREATE TABLE Account (AccountGUID CHAR(36) PRIMARY KEY, AccountAbbreviation VARCHAR(10));
CREATE TABLE GSTCode (GSTCodeGUID CHAR(36) PRIMARY KEY, GSTCode VARCHAR(10));
CREATE TABLE Items (ItemGUID CHAR(36) PRIMARY KEY, ItemCode VARCHAR(20), ItemDescription VARCHAR(255), AccountingItemCode VARCHAR(30), AccountGUID CHAR(36), GSTCodeGUID CHAR(36), ItemSellPrice DECIMAL(12,2), XeroGUID CHAR(36));
CREATE TABLE GeneralLedger (GLGUID CHAR(36) PRIMARY KEY, GLID INT, ClientGUID CHAR(36), GLTransactionDateTime DATETIME, GLTransactionTypeID INT, InvoiceStatus INT, GLAmount DECIMAL(12,2), GLPractitionerID INT, GLPaymentTypeGUID CHAR(36), GLHistory TEXT, XeroGUID CHAR(36));
CREATE TABLE InvoicesItems (InvoiceItemGUID CHAR(36) PRIMARY KEY, GLGUID CHAR(36), ItemGUID CHAR(36), InvoiceItemDescription VARCHAR(255), ItemQuantity DECIMAL(12,2), InvoiceItemSellPrice DECIMAL(12,2), ItemDiscount DECIMAL(12,2), ItemGSTAmount DECIMAL(12,2));
CREATE TABLE GeneralLedgerPayment (GeneralLedgerPaymentGUID CHAR(36) PRIMARY KEY, GLGUID CHAR(36), GLPaymentForGLGUID CHAR(36), AmountPaid DECIMAL(12,2), XeroInvoiceGUID CHAR(36), XeroPrepaymentGUID CHAR(36));
CREATE TABLE PaymentTypes (PaymentTypeGUID CHAR(36) PRIMARY KEY, PaymentType VARCHAR(50), SystemValue TINYINT(1));
CREATE TABLE MedicareClaimHistory (MedicareClaimHistoryGUID CHAR(36) PRIMARY KEY, Payment CHAR(36), ClaimStatus VARCHAR(20));
CREATE TABLE Audit (AuditGUID CHAR(36) PRIMARY KEY, UserID INT, AuditDate DATETIME, Action INT, AuditedRecord VARCHAR(255), RecordKey VARCHAR(50), ClientGUID CHAR(36));
