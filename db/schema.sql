-- The POS tables and columns that the reports read.
CREATE TABLE IF NOT EXISTS OrderTransaction (TransactionID int, ComputerID int, ShopID int, SaleDate date, TableID int, TransactionStatusID int, DocType int, ReceiptID int, ReceiptYear int, ReceiptMonth int, ServiceCharge decimal(18,4), TransactionVAT decimal(18,4), TransactionExcludeVAT decimal(18,4), ServiceChargeVAT decimal(18,4), MemberDiscountID int, Deleted int, CloseComputerID int);
CREATE TABLE IF NOT EXISTS OrderDetail (OrderDetailID int, TransactionID int, ComputerID int, ProductID int, ProductSetType int);
CREATE TABLE IF NOT EXISTS OrderDiscountDetail (OrderDetailID int, TransactionID int, ComputerID int, SalePrice decimal(18,4));
CREATE TABLE IF NOT EXISTS Products (ProductID int, ProductDeptID int);
CREATE TABLE IF NOT EXISTS ProductDept (ProductDeptID int, ProductGroupID int);
CREATE TABLE IF NOT EXISTS ProductGroup (ProductGroupID int, ProductGroupCode varchar(50));
CREATE TABLE IF NOT EXISTS ProductNewGroupMapping (ProductGroupCode varchar(50), ProductNewGroupID int);
CREATE TABLE IF NOT EXISTS ProductNewGroup (ProductNewGroupID int, ProductNewGroupCode varchar(50), ProductNewGroupName varchar(200), ProductNewGroupOrdering int, ProductNewGroupType int, SubGroupID int);
CREATE TABLE IF NOT EXISTS TableNo (TableID int, ZoneID int);
CREATE TABLE IF NOT EXISTS TableZone (ZoneID int, ZoneName varchar(200));
CREATE TABLE IF NOT EXISTS PayDetail (PayDetailID int, TransactionID int, ComputerID int, PayTypeID int, Amount decimal(18,4), CreditCardType int NOT NULL DEFAULT 0, PaidByName varchar(200), Paid decimal(18,4));
CREATE TABLE IF NOT EXISTS PayType (TypeID int, PayType varchar(100));
CREATE TABLE IF NOT EXISTS CreditCardType (CCTypeID int, CreditCardType varchar(100));
CREATE TABLE IF NOT EXISTS PayByCreditMoney (CMComputerID int, ReceiptID int, ReceiptYear int, ReceiptMonth int, ShopID int, TransactionID int, ComputerID int, PayTypeID int, CreditCardType int, PayAmount decimal(18,4), PayDate date, CreditMoneyStatusID int, PaidStaffID int, VoidStaffID int, DocType int);
CREATE TABLE IF NOT EXISTS Report_MonthlySummary_Group (GroupID int, ReportGroupName varchar(200), ZoneID varchar(200), ZoneName varchar(200));
CREATE TABLE IF NOT EXISTS Members (MemberID int, MemberFirstName varchar(100), MemberLastName varchar(100));
CREATE TABLE IF NOT EXISTS Staffs (StaffID int, StaffFirstName varchar(100), StaffLastName varchar(100));
CREATE TABLE IF NOT EXISTS DocumentType (DocumentTypeID int, ComputerID int, ShopID int, LangID int, DocumentTypeHeader varchar(50));
