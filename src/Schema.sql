-- The tables of the accounting database that InvoiceMail reads and writes, with the columns its
-- statements name. Plain types, valid on SQL Server and PostgreSQL alike.

create table control (compname1 varchar(100), GSTNo varchar(20), Branchcode varchar(20));

create table modulename (mCaption varchar(50), mValue varchar(100), Int1 int, Int5 int);

create table billtrackmst (AlterCode varchar(10), Srl int);

create table acm (code int, slcd varchar(5), altercode varchar(20), name varchar(100), area int,
  CrLimitLock decimal(18,2), GSTNo varchar(20), serieslock varchar(10), Email varchar(200),
  invexport varchar(1), sbtype varchar(5));

create table acmextra (code int, slcd varchar(5), city varchar(50), pin varchar(10));

create table Master (code int, slcd varchar(5), Name varchar(100));

create table salepurchase1 (vdt date, vtyp varchar(10), vno int, GSTvno varchar(30), Acno int,
  Amt decimal(18,2), FrBr varchar(1), trntype varchar(5), status varchar(1), Nom int,
  WsDrCode int, NOP int, Synctag int);

create table Salepurchase1Extra (Vdt date, Vtype varchar(10), Vno int, DeliverBy varchar(50));

-- Invoice lines. ExportInvoice copies an invoice's lines into its work table and adds GSTVno.
create table Salepurchase2 (Vdt date, Vtype varchar(10), Vno int, Acno int, Srlno int, Itemc int,
  Batch varchar(20), Batch1 varchar(20), Expiry varchar(5), Qty decimal(18,2), Fqty decimal(18,2),
  HalfP decimal(18,2), FTRate decimal(18,2), Trate decimal(18,2), MRP decimal(18,2),
  Dis decimal(18,2), Disamt decimal(18,2), Excise decimal(18,2), Tax decimal(18,2),
  TaxAmt decimal(18,2), AdnlVat decimal(18,2), NetAmt decimal(18,2), LocalCent decimal(18,2),
  Scm1 decimal(18,2), Scm2 decimal(18,2), Scmper decimal(18,2), ScmPerAmt decimal(18,2),
  hsamt decimal(18,2), SGST decimal(18,2), SGSTAmt decimal(18,2), CGST decimal(18,2),
  CGSTAmt decimal(18,2), IGST decimal(18,2), IGSTAmt decimal(18,2), GSTCess decimal(18,2),
  GSTCessAmt decimal(18,2), HSNCode varchar(20));

create table Ldgr (Vtype varchar(10), Smark varchar(10));

create table Item (Code int, Name varchar(100), BarCode varchar(30), pack varchar(20),
  pic varchar(20), unit int, hsncode varchar(20), cgst decimal(18,2), sgst decimal(18,2),
  igst decimal(18,2), escode varchar(20), CompCode int, Location varchar(20), Prate decimal(18,2),
  CompUPC varchar(30));

create table Company (Code int, Name varchar(100), Shortname varchar(20), Altercode varchar(20));

create table Rack (Rack varchar(20), Row varchar(20));
