-- The practice database (MariaDB): the tables that the accounting export reads and writes, and
-- the four procedures that list what can be exported. Each procedure body is one statement, so
-- the file runs as it is, in the mariadb client or as one batch.

CREATE TABLE State (StateGUID CHAR(36) PRIMARY KEY, StateRegion VARCHAR(50));
CREATE TABLE Postcode (PostcodeGUID CHAR(36) PRIMARY KEY, Postcode_ VARCHAR(10), Suburb VARCHAR(100), StateRegion CHAR(36));
CREATE TABLE Client (ClientGUID CHAR(36) PRIMARY KEY, FriendlyClientID VARCHAR(50), FirstName VARCHAR(100),
    LastName VARCHAR(100), ClientEntryTypeID INT, MYOBGUID CHAR(36));
CREATE TABLE Address (AddressGUID CHAR(36) PRIMARY KEY, Client CHAR(36), AddressLine1 VARCHAR(255), AddressLine2 VARCHAR(255),
    Postcode CHAR(36));
CREATE TABLE Email (EmailGUID CHAR(36) PRIMARY KEY, Client CHAR(36), EmailAddress VARCHAR(255));
CREATE TABLE Phone (PhoneGUID CHAR(36) PRIMARY KEY, Client CHAR(36), PhoneNo VARCHAR(50));
CREATE TABLE GSTCode (GSTCodeGUID CHAR(36) PRIMARY KEY, GSTCode_ VARCHAR(10));
CREATE TABLE Account (AccountGUID CHAR(36) PRIMARY KEY, AccountAbbreviation VARCHAR(50));
CREATE TABLE PaymentTypes (PaymentTypeGUID CHAR(36) PRIMARY KEY, PaymentType VARCHAR(50));
CREATE TABLE Items (ItemGUID CHAR(36) PRIMARY KEY, AccountingItemCode VARCHAR(30), ItemDescription VARCHAR(255),
    ItemLongDescription TEXT, AccountGUID CHAR(36), GSTCodeGUID CHAR(36), ItemSellPrice DECIMAL(18,4),
    IsSaleable TINYINT(1), SellPriceIncludesGST TINYINT(1), MYOBGUID CHAR(36));
CREATE TABLE Users (UserID INT PRIMARY KEY, UserFirstName VARCHAR(100), UserLastName VARCHAR(100), MYOBGUID CHAR(36));
CREATE TABLE GeneralLedger (GLGUID CHAR(36) PRIMARY KEY, GLID INT, GLTransactionTypeID INT, GLTransactionDateTime DATETIME,
    Client CHAR(36), GLAmount DECIMAL(18,4), InvoiceGrandTotal DECIMAL(18,4), InvoiceStatus INT, GLPractitionerID INT,
    GLPaymentTypeGUID CHAR(36), GLHistory TEXT, MYOBGUID CHAR(36));
CREATE TABLE InvoicesItems (InvoiceItemGUID CHAR(36) PRIMARY KEY, GLGUID CHAR(36), ItemGUID CHAR(36), InvoiceItemCode VARCHAR(30),
    InvoiceItemDescription VARCHAR(255), ItemQuantity DECIMAL(18,4), InvoiceItemSellPrice DECIMAL(18,4), ItemDiscount DECIMAL(18,4),
    ItemGSTAmount DECIMAL(18,4), InvoiceItemGSTTotal DECIMAL(18,4), InvoiceItemMYOBRowID INT);
-- A payment (GLPaymentGLGUID) applied to an invoice or refund (GLPaymentForGLGUID).
CREATE TABLE GeneralLedgerPayment (GLPaymentGUID CHAR(36) PRIMARY KEY, GLPaymentGLGUID CHAR(36), GLPaymentForGLGUID CHAR(36),
    AmountPaid DECIMAL(18,4), GeneralLedgerPaymentMYOBRowID INT);
CREATE TABLE DBOptions (DBOption VARCHAR(100) PRIMARY KEY, DBOptionValue VARCHAR(255));

-- Clients that can be exported (entry type 1 or 3).
CREATE PROCEDURE MP_MYOBCUSTOMERS()
    SELECT FriendlyClientID AS `Card ID`, LastName AS `Last Name`, FirstName AS `First Name`
    FROM Client WHERE ClientEntryTypeID IN (1, 3) ORDER BY LastName, FirstName;

-- Items that have an accounting item code.
CREATE PROCEDURE MP_MYOBITEMS()
    SELECT ItemGUID, AccountingItemCode AS `Item Code`, ItemDescription AS `Description`, ItemSellPrice AS `Price`
    FROM Items WHERE AccountingItemCode <> '' ORDER BY AccountingItemCode;

-- Invoices (transaction type 2) dated from pStart to before pEnd.
CREATE PROCEDURE MP_MYOBITEMSALES(pStart DATETIME, pEnd DATETIME)
    SELECT g.GLGUID, g.GLID AS `Invoice No.`, g.GLTransactionDateTime AS `Date`,
        CONCAT(c.LastName, ', ', c.FirstName) AS `Client`, g.InvoiceGrandTotal AS `Amount`
    FROM GeneralLedger g LEFT JOIN Client c ON c.ClientGUID = g.Client
    WHERE g.GLTransactionTypeID = 2 AND g.GLTransactionDateTime >= pStart AND g.GLTransactionDateTime < pEnd
    ORDER BY g.GLTransactionDateTime, g.GLID;

-- Payments (transaction type 1) dated from pStart to before pEnd: Invoice when applied to
-- invoices, Refund when applied to refunds, Payment when applied to nothing.
CREATE PROCEDURE MP_MYOBPAYMENTS(pAccount VARCHAR(50), pStart DATETIME, pEnd DATETIME)
    SELECT g.GLGUID, g.GLID AS `Payment ID No.`,
        CASE WHEN EXISTS (SELECT 1 FROM GeneralLedgerPayment p JOIN GeneralLedger f ON f.GLGUID = p.GLPaymentForGLGUID
                          WHERE p.GLPaymentGLGUID = g.GLGUID AND f.GLTransactionTypeID = 2) THEN 'Invoice'
             WHEN EXISTS (SELECT 1 FROM GeneralLedgerPayment p JOIN GeneralLedger f ON f.GLGUID = p.GLPaymentForGLGUID
                          WHERE p.GLPaymentGLGUID = g.GLGUID AND f.GLTransactionTypeID = 3) THEN 'Refund'
             ELSE 'Payment' END AS TransactionType,
        g.GLTransactionDateTime AS `Date`, CONCAT(c.LastName, ', ', c.FirstName) AS `Client`, g.GLAmount AS `Amount`,
        pAccount AS `Deposit Account`
    FROM GeneralLedger g LEFT JOIN Client c ON c.ClientGUID = g.Client
    WHERE g.GLTransactionTypeID = 1 AND g.GLTransactionDateTime >= pStart AND g.GLTransactionDateTime < pEnd
    ORDER BY g.GLTransactionDateTime, g.GLID;
