-- Stand-in for a MYOB company file's import tables (MYOB's own file and ODBC driver can't be had).
-- Make a company file with: sqlite3 company.myo < myob_schema.sql
-- Each table takes the fields of one USDBTransfer table class; a required field left blank is refused.
CREATE TABLE "MYOB.Import_Accounts" (AccountNumber TEXT NOT NULL CHECK (AccountNumber <> ''), AccountName TEXT NOT NULL CHECK (AccountName <> ''), AccountType TEXT);
CREATE TABLE "MYOB.Import_Activities" (ActivityID TEXT NOT NULL CHECK (ActivityID <> ''), ActivityName TEXT, Rate NUMERIC);
CREATE TABLE "MYOB.Import_Customer_Cards" (CardRecordID INTEGER PRIMARY KEY, CoLastName TEXT NOT NULL CHECK (CoLastName <> ''), FirstName TEXT, CardID TEXT);
CREATE TABLE "MYOB.Import_Employee_Cards" (CardRecordID INTEGER PRIMARY KEY, CoLastName TEXT NOT NULL CHECK (CoLastName <> ''), FirstName TEXT, CardID TEXT);
CREATE TABLE "MYOB.Import_Personal_Cards" (CardRecordID INTEGER PRIMARY KEY, CoLastName TEXT NOT NULL CHECK (CoLastName <> ''), FirstName TEXT, CardID TEXT);
CREATE TABLE "MYOB.Import_Supplier_Cards" (CardRecordID INTEGER PRIMARY KEY, CoLastName TEXT NOT NULL CHECK (CoLastName <> ''), FirstName TEXT, CardID TEXT);
CREATE TABLE "MYOB.Import_Items" (ItemNumber TEXT NOT NULL CHECK (ItemNumber <> ''), ItemName TEXT, SellingPrice NUMERIC);
CREATE TABLE "MYOB.Import_Jobs" (JobNumber TEXT NOT NULL CHECK (JobNumber <> ''), JobName TEXT);
CREATE TABLE "MYOB.Import_Pay_Bills" (CoLastName TEXT NOT NULL CHECK (CoLastName <> ''), PurchaseNumber TEXT, AmountApplied NUMERIC);
CREATE TABLE "MYOB.Import_Receive_Payments" (CoLastName TEXT NOT NULL CHECK (CoLastName <> ''), InvoiceNumber TEXT, AmountApplied NUMERIC);
CREATE TABLE "MYOB.Import_Receive_Money" (DepositAccount TEXT NOT NULL CHECK (DepositAccount <> ''), ReceiptDate TEXT, AccountNumber TEXT NOT NULL CHECK (AccountNumber <> ''), Amount NUMERIC);
CREATE TABLE "MYOB.Import_Spend_Money" (PaymentAccount TEXT NOT NULL CHECK (PaymentAccount <> ''), PaymentDate TEXT, AccountNumber TEXT NOT NULL CHECK (AccountNumber <> ''), Amount NUMERIC);
CREATE TABLE "MYOB.Import_Service_Purchases" (CoLastName TEXT NOT NULL CHECK (CoLastName <> ''), PurchaseNumber TEXT, PurchaseDate TEXT, AccountNumber TEXT NOT NULL CHECK (AccountNumber <> ''), Amount NUMERIC);
CREATE TABLE "MYOB.Import_Item_Purchases" (CoLastName TEXT NOT NULL CHECK (CoLastName <> ''), PurchaseNumber TEXT, PurchaseDate TEXT, ItemNumber TEXT NOT NULL CHECK (ItemNumber <> ''), Quantity NUMERIC);
CREATE TABLE "MYOB.Import_Item_Sales" (CoLastName TEXT NOT NULL CHECK (CoLastName <> ''), InvoiceNumber TEXT, SaleDate TEXT, ItemNumber TEXT NOT NULL CHECK (ItemNumber <> ''), Quantity NUMERIC);
CREATE TABLE "MYOB.Import_Service_Sales" (CoLastName TEXT NOT NULL CHECK (CoLastName <> ''), InvoiceNumber TEXT, SaleDate TEXT, AccountNumber TEXT NOT NULL CHECK (AccountNumber <> ''), Amount NUMERIC);
CREATE TABLE "MYOB.Import_General_Journals" (JournalNumber TEXT, JournalDate TEXT, Memo TEXT, GSTReporting TEXT, AccountNumber TEXT NOT NULL CHECK (AccountNumber <> ''), DebitExTaxAmount NUMERIC, DebitIncTaxAmount NUMERIC, CreditExTaxAmount NUMERIC, CreditIncTaxAmount NUMERIC, TaxCode TEXT);
