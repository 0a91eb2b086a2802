-- The tables that the mixed and travel payment pages read and write, and the pass-flag function
-- their list query calls. Loaded after stubs/SqlServerStandIn/setup.sql; rerunnable.

-- Departments, valid between two dates.
CREATE TABLE IF NOT EXISTS sysDep (depNo varchar(10) PRIMARY KEY, depName varchar(60) NOT NULL,
  depSDate date NOT NULL, depEDate date);
CREATE TABLE IF NOT EXISTS accKind (akdNo varchar(10) PRIMARY KEY, akdName varchar(60) NOT NULL);
-- Budget sources of a year: the host departments holding its budget.
CREATE TABLE IF NOT EXISTS bgtSource (bgtYear int, depNo varchar(10), PRIMARY KEY (bgtYear, depNo));
CREATE TABLE IF NOT EXISTS bizUnit (bizYear int, bizNo varchar(10), bizName varchar(60) NOT NULL,
  PRIMARY KEY (bizYear, bizNo));
CREATE TABLE IF NOT EXISTS depPlan (plaYear int, depNo varchar(10), plaPlanCode varchar(20),
  plaPlanName varchar(100) NOT NULL, plaSDate date NOT NULL, plaEDate date, PRIMARY KEY (plaYear, depNo, plaPlanCode));
-- Expense items of a department's plans, by code version.
CREATE TABLE IF NOT EXISTS depPlanOutlay (depNo varchar(10), plaPlanCode varchar(20), codCodeVer int,
  oulOutlayCode varchar(20), oulOutlayName varchar(100) NOT NULL, oulSDate date NOT NULL, oulEDate date,
  PRIMARY KEY (depNo, plaPlanCode, codCodeVer, oulOutlayCode));

-- Documents (M), their sub-numbers (M1) and the handlers they are assigned to (MA).
CREATE TABLE IF NOT EXISTS actMain (acmYear int, acmNo int, acmWordNum varchar(20) NOT NULL,
  acmTopWordNum varchar(20), acmSourWordNum varchar(20), acmDate date, acmMonth int,
  acmBgtUnitNo varchar(10), acmWorkUnitNo varchar(10), acmWorkUserNo varchar(20), acmTeaCode varchar(10),
  acmAccKind varchar(10), acmBizNo varchar(10), acmPayKind varchar(2), acmKidNum varchar(10),
  acmActKind varchar(2), acmFormName varchar(60), acmMemo varchar(200), acmMoney numeric(14,2),
  acmUnitPassFlag varchar(1), acmProdVisaKind varchar(1), acmEtcPayment varchar(1),
  acmFinalFlag varchar(1), acmFinalDTime varchar(19), PRIMARY KEY (acmYear, acmNo));
CREATE TABLE IF NOT EXISTS actMain1 (acmYear int, acmNo int, acmNo1 int, acmDate date,
  acmWorkUnitNo varchar(10), acmWorkUserNo varchar(20), acmMoney numeric(14,2), PRIMARY KEY (acmYear, acmNo, acmNo1));
CREATE TABLE IF NOT EXISTS actMain1Ass (acmYear int, acmNo int, acmNo1 int, assWorkUnitNo varchar(10),
  assWorkUserNo varchar(20));
-- A document's budget lines, and their budget by month.
CREATE TABLE IF NOT EXISTS actVisa (acmYear int, acmNo int, acvNo int, plaPlanCode varchar(20),
  codCodeVer int, oulOutlayCode varchar(20), oulOutlayName varchar(100), acvMoney numeric(14,2) NOT NULL,
  acvMemo varchar(200), acvFundAccDetailNo varchar(20), PRIMARY KEY (acmYear, acmNo, acvNo));
CREATE TABLE IF NOT EXISTS actVisaMonth (acmYear int, acmNo int, acvNo int, acvMonth int,
  acvMonthMoney numeric(14,2) NOT NULL, PRIMARY KEY (acmYear, acmNo, acvNo, acvMonth));

-- Payments of a document: acpPayNoPrv counts them within the document, acpPayNo within the year.
CREATE TABLE IF NOT EXISTS actPay (acmYear int, acmNo int, acmNo1 int NOT NULL, acpPayYear int,
  acpPayNoPrv int, acpPayNo int NOT NULL, acpMonth int, acpPayName varchar(100), acpMoney numeric(14,2),
  acpGroupNo varchar(10), acpBuyKind varchar(2), acpOulName varchar(200),
  acpPassFlag varchar(1), acpPassDate date, acpPassUser varchar(40), acpPassDTime varchar(19),
  acpUnitPassFlag varchar(1), acpUnitPassDate date, acpUnitPassUser varchar(40), acpUnitPassDTime varchar(19),
  acpReadyFlag varchar(1), PRIMARY KEY (acmYear, acmNo, acpPayYear, acpPayNoPrv));
-- A payment's budget lines; acvExchNo is the old accounting system's exchange number.
CREATE TABLE IF NOT EXISTS actPayVisa (acmYear int, acmNo int, acpPayYear int, acpPayNoPrv int,
  acvNo int, acvMoney numeric(14,2) NOT NULL, acvExchNo varchar(20),
  PRIMARY KEY (acmYear, acmNo, acpPayYear, acpPayNoPrv, acvNo));
-- Travel data of a payment, its days, and its link to an absence record.
CREATE TABLE IF NOT EXISTS actPayTrl (acmYear int, acmNo int, acmNo1 int, acmTrlNo int, acpPayYear int,
  acpPayNoPrv int, acpTrlNo int, acpTrlDepName varchar(60), acpTrlEmpName varchar(40),
  acpTrlEmpCode varchar(20), acpTrlRankLevelName varchar(20), acpTrlRankName varchar(40),
  acpTrlMemo varchar(200), PRIMARY KEY (acpPayYear, acpTrlNo));
CREATE TABLE IF NOT EXISTS actPayDtlTrl (acmYear int, acmNo int, acmNo1 int, acmTrlNo int, acpTrlNo int,
  acpPayYear int, acpPayNoPrv int, acdNo int, acdTrlDate date, acdTrlAddrS varchar(60),
  acdTrlAddrE varchar(60), acdMoney numeric(14,2), PRIMARY KEY (acpPayYear, acpTrlNo, acdNo));
CREATE TABLE IF NOT EXISTS relActTrlData (acmYear int, acmNo int, acmNo1 int, acpPayYear int,
  acpPayNoPrv int, absenceNo varchar(30) NOT NULL, PRIMARY KEY (acmYear, acmNo, acpPayYear, acpPayNoPrv));
-- Payments the cashier has paid.
CREATE TABLE IF NOT EXISTS cashPay (acpPayYear int, acpPayNo int, cshPayDate date NOT NULL,
  PRIMARY KEY (acpPayYear, acpPayNo));
-- Vendors, with the court-seizure mark.
CREATE TABLE IF NOT EXISTS codPayFactory (cpfNo varchar(20) PRIMARY KEY, cpfName varchar(100) NOT NULL,
  cpfSeizeFlag varchar(1));
-- The budget units a user may manage, by power set.
CREATE TABLE IF NOT EXISTS sysUserBgtUnit (usrNo int, usePowerNo int, depNo varchar(10),
  PRIMARY KEY (usrNo, usePowerNo, depNo));
-- Budget lines sent to the old accounting system.
CREATE TABLE IF NOT EXISTS accVisaData (accExchNo int PRIMARY KEY, acmYear int, acmNo int,
  acpPayYear int, acpPayNoPrv int, acvNo int, accMoney numeric(14,2), accSentDTime varchar(19));

-- '0' where the document (or its sub-number) has payments and the accounting office has approved
-- them all, else '1'.
CREATE OR REPLACE FUNCTION dbo.fn_GetSortPassFlagByMixPay(parAcmYear int, parAcmNo int, parAcmNo1 int, parSortPassFlag varchar)
RETURNS varchar LANGUAGE sql STABLE AS $$
  SELECT CASE WHEN EXISTS (SELECT 1 FROM actPay P WHERE P.acmYear = parAcmYear AND P.acmNo = parAcmNo AND P.acmNo1 = parAcmNo1)
    AND NOT EXISTS (SELECT 1 FROM actPay P WHERE P.acmYear = parAcmYear AND P.acmNo = parAcmNo AND P.acmNo1 = parAcmNo1
      AND COALESCE(P.acpPassFlag, '0') <> '1') THEN '0' ELSE '1' END
$$;
