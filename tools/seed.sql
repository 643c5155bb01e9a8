-- A small accounting database for a local run: one company, two customers with an invoice each.
insert into control values ('Local Pharma Distributors', '27ABCDE1234F1Z5', 'BR01');
insert into Ldgr values ('SB', 'S/B-');
insert into Company values (1, 'Acme Labs', 'ACME', 'AC01');
insert into Item (Code, Name, BarCode, pack, pic, unit, hsncode, cgst, sgst, igst, escode, CompCode, Location, Prate, CompUPC)
  values (10, 'Paracetamol 500', '8901000000010', '10x10', '10 TAB', 10, '3004', 6, 6, 0, 'E10', 1, 'R1', 15.50, 'UPC10');
insert into Rack values ('R1', 'A');
insert into acm values (101, 'CL', 'C101', 'City Chemists', 1, 30, '27AAAAA0000A1Z1', '', 'orders@citychem.localhost', 'C', '1'),
  (102, 'CL', 'C102', 'Town Medicals', 1, 15, '27BBBBB0000B1Z2', '', 'buyer@townmed.localhost', 'C', '1');
insert into acmextra values (101, 'CL', 'Pune', '411001'), (102, 'CL', 'Nashik', '422001');
insert into salepurchase1 (vdt, vtyp, vno, GSTvno, Acno, Amt, FrBr, trntype, status, Nom, WsDrCode, NOP, Synctag)
  values (current_date, 'SB', 1, 'SB-0001', 101, 224.00, '', 'SB', 'A', 0, 0, 1, 0),
  (current_date, 'SB', 2, 'SB-0002', 102, 112.00, '', 'SB', 'A', 0, 0, 1, 0);
insert into Salepurchase2 (Vdt, Vtype, Vno, Acno, Srlno, Itemc, Batch, Batch1, Expiry, Qty, Fqty, HalfP, FTRate, Trate, MRP, Dis, Disamt,
  Excise, Tax, TaxAmt, AdnlVat, NetAmt, LocalCent, Scm1, Scm2, Scmper, ScmPerAmt, hsamt, SGST, SGSTAmt, CGST, CGSTAmt, IGST, IGSTAmt, GSTCess, GSTCessAmt, HSNCode)
  values (current_date, 'SB', 1, 101, 1, 10, 'B1', 'B1', '05/28', 200, 0, 0, 10, 10, 20, 0, 0, 0, 12, 24, 0, 200, 0, 0, 0, 0, 0, 0, 6, 12, 6, 12, 0, 0, 0, 0, '3004'),
  (current_date, 'SB', 2, 102, 1, 10, 'B2', 'B2', '06/28', 100, 0, 0, 10, 10, 20, 0, 0, 0, 12, 12, 0, 100, 0, 0, 0, 0, 0, 0, 6, 6, 6, 6, 0, 0, 0, 0, '3004');
