-- Sample Sanchay Post data of one office (PO001), for the tests and the README's try-out.
-- T-SQL, run through the SQL Server stand-in: stubs/sqlserver/start.sh load tests/data/sample.sql
IF EXISTS (SELECT * FROM sys.sysdatabases WHERE name = 'post') DROP DATABASE post
IF EXISTS (SELECT * FROM sys.sysdatabases WHERE name = 'mde') DROP DATABASE mde
IF EXISTS (SELECT * FROM sys.sysdatabases WHERE name = 'sign') DROP DATABASE sign
IF EXISTS (SELECT * FROM sys.sysdatabases WHERE name = 'mde_sign') DROP DATABASE mde_sign
CREATE DATABASE post
CREATE DATABASE mde
CREATE DATABASE sign
CREATE DATABASE mde_sign
GO
USE sign
CREATE SCHEMA dcl
CREATE TABLE dcl.scan_record_table (scheme varchar(10), acctno varchar(10))
INSERT INTO dcl.scan_record_table VALUES ('SB','1001'),('SB','1003'),('RD','2001'),('MIS','3001'),('NSC IX','7501'),('C1','1101')
GO
USE mde_sign
CREATE SCHEMA dcl
CREATE TABLE dcl.scan_record_table (scheme varchar(10), acctno varchar(10))
INSERT INTO dcl.scan_record_table VALUES ('SB','1201'),('NC9','7601')
GO
USE post
CREATE SCHEMA dcl
CREATE TABLE dcl.default_po_name (pocode varchar(10), poname varchar(50), popin varchar(6))
INSERT INTO dcl.default_po_name VALUES ('PO001','Sample HO','440001')

CREATE TABLE dcl.indexreg (acctno varchar(10), name1 varchar(50), name2 varchar(50), addr1 varchar(100), pincode1 varchar(6), opendate datetime, actype varchar(2), acstatus varchar(2), chqacct char(1), minor char(1), pocode varchar(10))
INSERT INTO dcl.indexreg VALUES
 ('1001','RAM KUMAR',NULL,'12 MAIN ROAD','440001','01/10/2005','JA','o','Y','N','PO001'),
 ('1002','SITA DEVI',NULL,'4 STATION ROAD','440002','02/20/2010','SD','s','N','Y','PO001'),
 ('1003','GOPAL RAO','LAXMI RAO','7 HILL VIEW','440003','03/15/2012','PN','f','N','N','PO001'),
 ('1004','CLOSED ACCOUNT',NULL,'1 OLD LANE','440004','04/01/2001','SI','c','N','N','PO001'),
 ('1005','NREGA WORKER',NULL,'VILLAGE ROAD','440005','05/05/2015','NS','o','N','N','PO001')
CREATE TABLE dcl.nomineeinfo (ACCTNO varchar(10), NOMINEENO int, SCHEME varchar(5), STATUS char(1))
INSERT INTO dcl.nomineeinfo VALUES ('1001',1,'SB','R'),('2001',2,'RD','R'),('3001',1,'MIS','R'),('8001',1,'TD','R')
CREATE TABLE dcl.comnindx (acctno varchar(10), SCHEME varchar(5), name3 varchar(50))
INSERT INTO dcl.comnindx VALUES ('1003','SB','THIRD HOLDER')
CREATE TABLE dcl.chqreg (acctno varchar(10), chqno int, chqstatus char(1), issuedate datetime)
INSERT INTO dcl.chqreg VALUES ('1001',101,'N','01/02/2012'),('1001',102,'N','01/02/2012'),('1001',102,'S','02/02/2012')
CREATE TABLE dcl.ledger (ACCTNO varchar(10), SEQNO int, LOTDATE datetime, ibbdate datetime, BALANCE money, transtype char(2), amount money)
INSERT INTO dcl.ledger VALUES
 ('1001',1,'04/01/2010','04/01/2010',1000,'DP',1000),('1001',7,'05/02/2012','05/02/2012',2500.50,'DP',1500.50),('1001',9,'05/02/2012','05/02/2012',2600.75,'DP',100.25),
 ('1002',1,'06/01/2015','06/01/2015',500,'DP',500),
 ('1003',1,'07/01/2016','07/01/2016',1200,'DP',1200),
 ('1005',1,'08/01/2017','08/01/2017',50,'DP',50)
CREATE TABLE dcl.bo_details (SCHEME varchar(5), acctno varchar(10), branch_name varchar(50))
INSERT INTO dcl.bo_details VALUES ('SB','1001','BO ONE'),('SB','1002','BO TWO'),('RD','2001','BO ONE'),('TD','8001','BO TWO')
CREATE TABLE dcl.accountopen_through_agent (AGENTCODE varchar(10), SCHEME varchar(5), acctno varchar(10), transdate datetime)
INSERT INTO dcl.accountopen_through_agent VALUES ('AG01','SB','1001','01/10/2005'),('AG02','RD','2001','01/15/2020'),('AG01','RD','2001','01/20/2020')
CREATE TABLE dcl.nsc_agents (authority_no varchar(10))
INSERT INTO dcl.nsc_agents VALUES ('AG01'),('AG02')
CREATE TABLE dcl.Agt_Act (acctno varchar(10), pan_no varchar(10), agentid varchar(10))
INSERT INTO dcl.Agt_Act VALUES ('1001','ABCDE1234F','AG01'),('1001','ABCDE1234F','AG01'),('1003','','AG02')
CREATE TABLE dcl.UIDAI (ACCTNO varchar(10), UIDNO varchar(12), SCHEME varchar(5), POCODE varchar(10))
INSERT INTO dcl.UIDAI VALUES ('1001','123412341234','SB','PO001'),('1003','567856785678','SB','PO001'),('5001','111122223333','PPF','PO001')
CREATE TABLE dcl.nregs_jobcard_acctno (ACCTNO varchar(10), JOBCARDNO varchar(30))
INSERT INTO dcl.nregs_jobcard_acctno VALUES ('1005','MH-01-001')

CREATE TABLE dcl.rdindex (ACCTNO varchar(10), name1 varchar(50), addr1 varchar(100), pincode1 varchar(6), opendate datetime, actype varchar(2), remarks varchar(50), pocode varchar(10), MNTHLYDEP money, minor char(1))
INSERT INTO dcl.rdindex VALUES
 ('2001','RD HOLDER','3 PARK STREET','440001','01/15/2020','S','New','PO001',500,'N'),
 ('2002','RD STOPPED','9 RIVER ROAD','440002','04/10/2019','JA','DISCONTINUED','PO001',100,'Y'),
 ('2003','RD CLOSED','2 LAKE ROAD','440002','04/10/2015','S','Closed','PO001',100,'N')
CREATE TABLE dcl.rdjrnl (ACCTNO varchar(10), LOTDate datetime, MNTHCNT int)
INSERT INTO dcl.rdjrnl VALUES ('2001','01/15/2020',1),('2001','02/15/2021',14),('2002','08/10/2019',5)
CREATE TABLE dcl.rdmisc (acctno varchar(10), transtype char(1), remarks varchar(30), balance money, amount money, loanint money, seqno int)
INSERT INTO dcl.rdmisc VALUES ('2001','L','LOAN',3000,3000,0,1),('2001','L','LOAN',2500,500,0,2)
CREATE TABLE dcl.si_reg (FACCTYPE varchar(5), FACCTNO varchar(10), TACCTYPE varchar(5), TACCTNO varchar(10))
INSERT INTO dcl.si_reg VALUES ('MIS','3001','RD','2001')

CREATE TABLE dcl.mindxreg (ACCTNO varchar(10), name1 varchar(50), addr1 varchar(100), pincode1 varchar(6), opendate datetime, actype varchar(2), remarks varchar(50), pocode varchar(10), DEPOSIT money, INTEREST money, minor char(1))
INSERT INTO dcl.mindxreg VALUES
 ('3001','MIS HOLDER','5 TEMPLE ROAD','440001','06/05/2023','JB','New','PO001',100000,500,'N'),
 ('3002','MIS CLOSED','6 TEMPLE ROAD','440001','06/05/2016','S','closed','PO001',50000,250,'N')
CREATE TABLE dcl.mledger (ACCTNO varchar(10), TRANSDATE datetime, MNTHCNT int)
INSERT INTO dcl.mledger VALUES ('3001','07/05/2023',1),('3001','04/05/2024',10)

CREATE TABLE dcl.scs_index (ACCTNO varchar(10), name1 varchar(50), ADDR1 varchar(100), addr2 varchar(100), pincode varchar(6), ibbdate datetime, acstatus varchar(2), pocode varchar(10), ACTYPE varchar(2), DEPAMT money, DOCTYPE varchar(5), DOCNO varchar(20))
INSERT INTO dcl.scs_index VALUES ('4001','SENIOR CITIZEN','8 GANDHI NAGAR',' NEAR SCHOOL','440006','01/01/2024','O','PO001','S',200000,'PAN','PQRSX9876K')
CREATE TABLE dcl.scs_ledger (acctno varchar(10), withdraw_on datetime, withdraw money, draw_status char(1), eligible_date datetime)
INSERT INTO dcl.scs_ledger VALUES ('4001','04/01/2024',4100,'Y','03/31/2024'),('4001',NULL,4100,'N','06/30/2024')
CREATE TABLE dcl.tds_exemption (Acctno varchar(10), finyear varchar(9))
INSERT INTO dcl.tds_exemption VALUES ('4001','2026-2027'),('4001','2027-2028')

CREATE TABLE dcl.ppf_indexreg (ACCTNO varchar(10), name varchar(50), addr varchar(100), pincode varchar(6), opendate datetime, actype char(1), status varchar(2), pocode varchar(10))
INSERT INTO dcl.ppf_indexreg VALUES ('5001','PPF HUF','10 MG ROAD','440007','04/01/2014','H','A','PO001'),('5002','PPF CLOSED','11 MG ROAD','440007','04/01/2000','I','C','PO001')
CREATE TABLE dcl.ppf_nominee_info (ACCTNO varchar(10), NOMNO int, STATUS char(1))
INSERT INTO dcl.ppf_nominee_info VALUES ('5001',1,'R'),('5001',1,'R')
CREATE TABLE dcl.ppf_ledger (ACCTNO varchar(10), TRANSNO int, lotDATE datetime, ibbdate datetime, BALANCE money, transtype varchar(2))
INSERT INTO dcl.ppf_ledger VALUES ('5001',1,'04/01/2014','04/01/2014',1000,'DP'),('5001',2,'04/01/2020','04/01/2020',75000,'DP')
CREATE TABLE dcl.ppf_loandet (acctno varchar(10), status varchar(2), balance money, loandate datetime)
INSERT INTO dcl.ppf_loandet VALUES ('5001','LA',2000,'05/01/2020')

CREATE TABLE dcl.kvp_gardfile (SLNO varchar(10), PREFIX varchar(5), SUFFIX int, remarks varchar(30), status char(1), keydate datetime, transdate datetime, total_amt money, DENOM money)
INSERT INTO dcl.kvp_gardfile VALUES
 ('6001','12AB',345678,'PURCHASED','A','05/05/2010','05/05/2010',NULL,1000),
 ('6001','12AB',345679,'PLEDGED','A','05/05/2010','05/05/2010',NULL,500),
 ('6002','14CD',111222,'PURCHASED','A','12/01/2015','12/01/2015',NULL,5000)
CREATE TABLE dcl.kvp_binder (slno varchar(10), remarks varchar(30), transdate datetime, NAME1 varchar(50), ACTYPE char(1), minor char(1))
INSERT INTO dcl.kvp_binder VALUES ('6001','Purchased','05/05/2010','KVP HOLDER','S','N'),('6002','Purchased','12/01/2015','KVN HOLDER','S','Y')
CREATE TABLE dcl.kvp_addrbook (ACCTNO varchar(10), Addr1 varchar(100), PINCODE varchar(6))
INSERT INTO dcl.kvp_addrbook VALUES ('6001','20 NEHRU ROAD','440008'),('6002','21 NEHRU ROAD','440008')
CREATE TABLE dcl.nsc_gardfile (SLNO varchar(10), PREFIX varchar(5), SUFFIX int, remarks varchar(30), status char(1), keydate datetime, transdate datetime, total_amt money, DENOM money)
INSERT INTO dcl.nsc_gardfile VALUES ('7001','8NS',123456,'PURCHASED','A','03/03/2013','03/03/2013',NULL,10000)
CREATE TABLE dcl.nsc_binder (slno varchar(10), remarks varchar(30), transdate datetime, NAME1 varchar(50), NSCTYPE char(1), minor char(1))
INSERT INTO dcl.nsc_binder VALUES ('7001','Purchased','03/03/2013','NSC HOLDER','S','N')
CREATE TABLE dcl.nsc_addrbook (ACCTNO varchar(10), Addr1 varchar(100), PINCODE varchar(6))
INSERT INTO dcl.nsc_addrbook VALUES ('7001','30 SHIVAJI ROAD','440009')
CREATE TABLE dcl.nscix_gardfile (SLNO varchar(10), PREFIX varchar(5), SUFFIX int, remarks varchar(30), status char(1), keydate datetime, transdate datetime, total_amt money, DENOM money)
INSERT INTO dcl.nscix_gardfile VALUES ('7501','9NS',654321,'PURCHASED','A','01/01/2016','01/01/2016',NULL,20000)
CREATE TABLE dcl.nscix_binder (slno varchar(10), remarks varchar(30), transdate datetime, NAME1 varchar(50), NSCTYPE char(1), minor char(1))
INSERT INTO dcl.nscix_binder VALUES ('7501','Purchased','01/02/2016','NSC IX HOLDER','S','N')
CREATE TABLE dcl.nscix_addrbook (ACCTNO varchar(10), Addr1 varchar(100), PINCODE varchar(6))
INSERT INTO dcl.nscix_addrbook VALUES ('7501','31 SHIVAJI ROAD','440009')

CREATE TABLE dcl.td_indexreg (ACCTNO varchar(10), name1 varchar(50), addr1 varchar(100), pincode1 varchar(6), opendate datetime, ACCTTYPE varchar(2), dipamt money, remarks varchar(30), pocode varchar(10), minor char(1))
INSERT INTO dcl.td_indexreg VALUES ('8001','TD HOLDER','40 CIVIL LINES','440010','06/01/2022','JA',10000,'PLEDGED','PO001','N')
CREATE TABLE dcl.td_ledger (acctno varchar(10), lotdate datetime)
INSERT INTO dcl.td_ledger VALUES ('8001','06/01/2022')
CREATE TABLE dcl.td_withdraw (Acctno varchar(10), INT_AMT money, int_status char(1), due_date datetime)
INSERT INTO dcl.td_withdraw VALUES ('8001',725,'N','06/01/2023'),('8001',725,'N','06/01/2024'),('8001',725,'Y','06/01/2025')

CREATE TABLE dcl.nss_indexreg (ACCTNO varchar(10), name varchar(50), opendate datetime, acttype varchar(2), actstatus varchar(2), pocode varchar(10))
INSERT INTO dcl.nss_indexreg VALUES ('9001','NSS HOLDER','04/01/1995','S','O','PO001')
CREATE TABLE dcl.nss_ledger (acctno varchar(10), SEQNO int, TRANSDATE datetime, BALANCE money, transtype varchar(2))
INSERT INTO dcl.nss_ledger VALUES ('9001',1,'04/01/1995',20000,'DP'),('9001',2,'04/01/2011',35000,'IN')
CREATE TABLE dcl.nss_customer (ACCTNO varchar(10), custid int, name varchar(50), ADDR varchar(100), PINCODE varchar(6), minor char(1))
INSERT INTO dcl.nss_customer VALUES ('9001',1,'NSS HOLDER','50 RING ROAD','440011','N')
CREATE TABLE dcl.nss_nomineeinfo (ACCTNO varchar(10), NOMNO int)
INSERT INTO dcl.nss_nomineeinfo VALUES ('9001',1)
CREATE TABLE dcl.manual_nss87_indexreg (ACCTNO varchar(10), name varchar(50), opendate datetime, acttype varchar(2), actstatus varchar(2), pocode varchar(10))
INSERT INTO dcl.manual_nss87_indexreg VALUES ('9501','NSS87 HOLDER WITH A LONG NAME','04/01/1988','JA','O','PO001')
CREATE TABLE dcl.manual_nss87_ledger (acctno varchar(10), SEQNO int, TRANSDATE datetime, BALANCE money, transtype varchar(2))
INSERT INTO dcl.manual_nss87_ledger VALUES ('9501',1,'04/01/2012',15000,'DP')
CREATE TABLE dcl.manual_nss87_customer (ACCTNO varchar(10), custid int, name varchar(50), ADDR varchar(100), PINCODE varchar(6), minor char(1))
INSERT INTO dcl.manual_nss87_customer VALUES ('9501',1,'NSS87 HOLDER','51 RING ROAD','440011','N')
CREATE TABLE dcl.manual_nss87_nomineeinfo (ACCTNO varchar(10), NOMNO int)

CREATE TABLE dcl.manual_sbdisc_indexreg (acctno varchar(10), scheme varchar(3), actstatus varchar(2), name varchar(50), acttype varchar(2), opendate datetime)
INSERT INTO dcl.manual_sbdisc_indexreg VALUES ('N1101','C1','O','DISC C1 HOLDER','S','01/01/2000'),('N1102','DS','O','DISC DS HOLDER','JA','02/02/2002')
CREATE TABLE dcl.manual_sbdisc_ledger (acctno varchar(10), seqno int, balance money)
INSERT INTO dcl.manual_sbdisc_ledger VALUES ('N1101',1,300),('N1101',2,450),('N1102',1,800),('N1102',2,820),('N1102',3,840)
CREATE TABLE dcl.manual_sbdisc_oldacctno_newacctno (scheme varchar(3), oldacctno varchar(10), newacctno varchar(10), oldnomno int)
INSERT INTO dcl.manual_sbdisc_oldacctno_newacctno VALUES ('C1','1101','N1101',NULL),('DS','1102','N1102',4)
CREATE TABLE dcl.manual_sbdisc_customer (acctno varchar(10), addr varchar(100), pincode varchar(6), custid varchar(2))
INSERT INTO dcl.manual_sbdisc_customer VALUES ('N1102','60 OLD TOWN','440012','1'),('N1102','60 OLD TOWN','440012','2')
CREATE TABLE dcl.manual_sbdisc_nomineeinfo (acctno varchar(10))
INSERT INTO dcl.manual_sbdisc_nomineeinfo VALUES ('N1102')
CREATE TABLE dcl.manual_sbdisc_gaurdianinfo (acctno varchar(10))

CREATE TABLE dcl.ssa_indexreg (ACCTNO varchar(10), name varchar(50), addr varchar(100), pincode varchar(6), opendate datetime, status varchar(2), pocode varchar(10))
INSERT INTO dcl.ssa_indexreg VALUES ('9901','SSA GIRL','70 SCHOOL ROAD','440013','01/22/2015','A','PO001')
CREATE TABLE dcl.ssa_ledger (ACCTNO varchar(10), TRANSNO int, lotDATE datetime, ibbdate datetime, BALANCE money)
INSERT INTO dcl.ssa_ledger VALUES ('9901',1,'01/22/2015','01/22/2015',1000),('9901',2,'01/22/2016','01/22/2016',13000)
GO
USE mde
CREATE SCHEMA dcl
CREATE TABLE dcl.default_po_name (pocode varchar(10), poname varchar(50), popin varchar(6))
CREATE TABLE dcl.indexreg (acctno varchar(10), name1 varchar(50), name2 varchar(50), addr1 varchar(100), pincode1 varchar(6), opendate datetime, actype varchar(2), acstatus varchar(2), chqacct char(1), minor char(1), pocode varchar(10))
CREATE TABLE dcl.nomineeinfo (ACCTNO varchar(10), NOMINEENO int, SCHEME varchar(5), STATUS char(1))
CREATE TABLE dcl.comnindx (acctno varchar(10), SCHEME varchar(5), name3 varchar(50))
CREATE TABLE dcl.chqreg (acctno varchar(10), chqno int, chqstatus char(1), issuedate datetime)
CREATE TABLE dcl.ledger (ACCTNO varchar(10), SEQNO int, LOTDATE datetime, ibbdate datetime, BALANCE money, transtype char(2), amount money)
CREATE TABLE dcl.nregs_jobcard_acctno (ACCTNO varchar(10), JOBCARDNO varchar(30))
CREATE TABLE dcl.rdindex (ACCTNO varchar(10), name1 varchar(50), addr1 varchar(100), pincode1 varchar(6), opendate datetime, actype varchar(2), remarks varchar(50), pocode varchar(10), MNTHLYDEP money, minor char(1))
CREATE TABLE dcl.rdjrnl (ACCTNO varchar(10), LOTDate datetime, MNTHCNT int)
CREATE TABLE dcl.rdmisc (acctno varchar(10), transtype char(1), remarks varchar(30), balance money, amount money, loanint money, seqno int)
CREATE TABLE dcl.si_reg (FACCTYPE varchar(5), FACCTNO varchar(10), TACCTYPE varchar(5), TACCTNO varchar(10))
CREATE TABLE dcl.mindxreg (ACCTNO varchar(10), name1 varchar(50), addr1 varchar(100), pincode1 varchar(6), opendate datetime, actype varchar(2), remarks varchar(50), pocode varchar(10), DEPOSIT money, INTEREST money, minor char(1))
CREATE TABLE dcl.mledger (ACCTNO varchar(10), TRANSDATE datetime, MNTHCNT int)
CREATE TABLE dcl.scs_index (ACCTNO varchar(10), name1 varchar(50), ADDR1 varchar(100), addr2 varchar(100), pincode varchar(6), ibbdate datetime, acstatus varchar(2), pocode varchar(10), ACTYPE varchar(2), DEPAMT money, DOCTYPE varchar(5), DOCNO varchar(20))
CREATE TABLE dcl.scs_ledger (acctno varchar(10), withdraw_on datetime, withdraw money, draw_status char(1), eligible_date datetime)
CREATE TABLE dcl.kvp_gardfile (SLNO varchar(10), PREFIX varchar(5), SUFFIX int, remarks varchar(30), status char(1), keydate datetime, transdate datetime, total_amt money, DENOM money)
CREATE TABLE dcl.kvp_binder (slno varchar(10), remarks varchar(30), transdate datetime, NAME1 varchar(50), ACTYPE char(1), minor char(1))
CREATE TABLE dcl.kvp_addrbook (ACCTNO varchar(10), Addr1 varchar(100), PINCODE varchar(6))
CREATE TABLE dcl.nsc_gardfile (SLNO varchar(10), PREFIX varchar(5), SUFFIX int, remarks varchar(30), status char(1), keydate datetime, transdate datetime, total_amt money, DENOM money)
CREATE TABLE dcl.nsc_binder (slno varchar(10), remarks varchar(30), transdate datetime, NAME1 varchar(50), NSCTYPE char(1), minor char(1))
CREATE TABLE dcl.nsc_addrbook (ACCTNO varchar(10), Addr1 varchar(100), PINCODE varchar(6))
CREATE TABLE dcl.nscix_addrbook (ACCTNO varchar(10), Addr1 varchar(100), PINCODE varchar(6))
CREATE TABLE dcl.nscix_gardfile (SLNO varchar(10), PREFIX varchar(5), SUFFIX int, remarks varchar(30), status char(1), keydate datetime, transdate datetime, total_amt money, DENOM money)
CREATE TABLE dcl.nss_indexreg (ACCTNO varchar(10), name varchar(50), opendate datetime, acttype varchar(2), actstatus varchar(2), pocode varchar(10))
CREATE TABLE dcl.nss_ledger (acctno varchar(10), SEQNO int, TRANSDATE datetime, BALANCE money, transtype varchar(2))
CREATE TABLE dcl.nss_customer (ACCTNO varchar(10), custid int, name varchar(50), ADDR varchar(100), PINCODE varchar(6), minor char(1))
CREATE TABLE dcl.nss_nomineeinfo (ACCTNO varchar(10), NOMNO int)
CREATE TABLE dcl.manual_sbdisc_indexreg (acctno varchar(10), scheme varchar(3), actstatus varchar(2), name varchar(50), acttype varchar(2), opendate datetime)
CREATE TABLE dcl.manual_sbdisc_ledger (acctno varchar(10), seqno int, balance money)
CREATE TABLE dcl.manual_sbdisc_oldacctno_newacctno (scheme varchar(3), oldacctno varchar(10), newacctno varchar(10), oldnomno int)
CREATE TABLE dcl.manual_sbdisc_customer (acctno varchar(10), addr varchar(100), pincode varchar(6), custid varchar(2))
CREATE TABLE dcl.manual_sbdisc_nomineeinfo (acctno varchar(10))
CREATE TABLE dcl.manual_sbdisc_gaurdianinfo (acctno varchar(10))
INSERT INTO dcl.default_po_name VALUES ('PO001','Sample HO','440001')
INSERT INTO dcl.indexreg VALUES ('1201','MANUAL SB',NULL,'80 FORT ROAD','440014','03/03/2003','SI','o','N','N','PO001')
INSERT INTO dcl.ledger VALUES ('1201',1,'03/03/2003','03/03/2003',700,'DP',700),('1201',2,'03/03/2013','03/03/2013',900.25,'DP',200.25)
INSERT INTO dcl.rdindex VALUES ('2201','MANUAL RD','81 FORT ROAD','440014','01/05/2021','S','New','PO001',200,'N')
INSERT INTO dcl.rdjrnl VALUES ('2201','01/05/2021',1),('2201','12/05/2021',12)
GO
