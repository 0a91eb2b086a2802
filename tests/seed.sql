-- Test data of one past year, after what an earlier run left of it: {Y} is the ROC year, {C} the
-- calendar one. Departments are valid from that year on (one only for its January), plans and
-- expense items in that year only.
DELETE FROM sysDep WHERE depNo LIKE 'D{Y}_';
DELETE FROM codPayFactory WHERE cpfNo = 'F{Y}';
DELETE FROM accKind WHERE akdNo = 'K{Y}';
DELETE FROM sysUserBgtUnit WHERE usrNo = {Y};
DELETE FROM depPlanOutlay WHERE depNo LIKE 'D{Y}_';
DELETE FROM bgtSource WHERE bgtYear = {Y};
DELETE FROM bizUnit WHERE bizYear = {Y};
DELETE FROM depPlan WHERE plaYear = {Y};
DELETE FROM actMain WHERE acmYear = {Y};
DELETE FROM actMain1 WHERE acmYear = {Y};
DELETE FROM actMain1Ass WHERE acmYear = {Y};
DELETE FROM actVisa WHERE acmYear = {Y};
DELETE FROM actVisaMonth WHERE acmYear = {Y};
DELETE FROM actPay WHERE acmYear = {Y};
DELETE FROM actPayVisa WHERE acmYear = {Y};
DELETE FROM actPayTrl WHERE acmYear = {Y};
DELETE FROM actPayDtlTrl WHERE acmYear = {Y};
DELETE FROM relActTrlData WHERE acmYear = {Y};
DELETE FROM cashPay WHERE acpPayYear = {Y};
DELETE FROM accVisaData WHERE acmYear = {Y};
INSERT INTO sysDep VALUES ('D{Y}1', '總務處{Y}', '{C}-01-01', NULL), ('D{Y}2', '人事室{Y}', '{C}-01-01', NULL),
  ('D{Y}9', '已裁撤{Y}', '{C}-01-01', '{C}-01-31');
INSERT INTO accKind VALUES ('K{Y}', '經常門{Y}');
INSERT INTO bgtSource VALUES ({Y}, 'D{Y}1'), ({Y}, 'D{Y}2');
INSERT INTO bizUnit VALUES ({Y}, 'B1', '業務一'), ({Y}, 'B2', '業務二');
INSERT INTO depPlan VALUES ({Y}, 'D{Y}1', 'P1', '計畫甲', '{C}-01-01', NULL), ({Y}, 'D{Y}1', 'P2', '計畫乙', '{C}-01-01', NULL),
  ({Y}, 'D{Y}2', 'P3', '計畫丙', '{C}-01-01', NULL);
INSERT INTO depPlanOutlay VALUES ('D{Y}1', 'P1', {Y}, 'O1', '國內旅費', '{C}-01-01', '{C}-12-31'),
  ('D{Y}1', 'P2', {Y}, 'O2', '雜支', '{C}-01-01', '{C}-12-31'), ('D{Y}2', 'P3', {Y}, 'O3', '設備', '{C}-01-01', '{C}-12-31');
-- Documents: 1 travel, 2 and 3 other kinds (3 with two sub-numbers), 4 of another kind list,
-- 5 not approved by its unit, 6 handled by another user of another team.
INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmDate, acmMonth, acmBgtUnitNo, acmWorkUnitNo, acmWorkUserNo, acmTeaCode,
  acmAccKind, acmBizNo, acmPayKind, acmKidNum, acmActKind, acmFormName, acmMemo, acmMoney, acmUnitPassFlag, acmProdVisaKind, acmEtcPayment) VALUES
  ({Y}, 1, 'T{Y}01', '{C}-03-02', 3, 'D{Y}1', 'D{Y}1', 'u1', 'T1', 'K{Y}', 'B1', '1', 'A', '1', '差旅費', '出差台北', 10000, '1', '1', '0'),
  ({Y}, 2, 'M{Y}02', '{C}-04-03', 4, 'D{Y}1', 'D{Y}1', 'u1', 'T1', 'K{Y}', 'B1', '1', 'A', '0', '混合', '採購文具', 5000, '1', '0', '1'),
  ({Y}, 3, 'M{Y}03', '{C}-05-04', 5, 'D{Y}2', 'D{Y}2', 'u1', 'T1', 'K{Y}', 'B2', '2', 'A', '0', '混合', '設備維修', 8000, '1', '0', '0'),
  ({Y}, 4, 'M{Y}04', '{C}-05-05', 5, 'D{Y}1', 'D{Y}1', 'u1', 'T1', 'K{Y}', 'B1', '1', 'B', '0', '混合', '另一種類', 1000, '1', '0', '0'),
  ({Y}, 5, 'M{Y}05', '{C}-06-06', 6, 'D{Y}1', 'D{Y}1', 'u1', 'T1', 'K{Y}', 'B1', '1', 'A', '0', '混合', '單位未審', 1000, '0', '0', '0'),
  ({Y}, 6, 'M{Y}06', '{C}-07-07', 7, 'D{Y}2', 'D{Y}2', 'u2', 'T2', 'K{Y}', 'B1', '1', 'A', '0', '其他表單', '他人承辦', 1000, '1', '0', '0');
INSERT INTO actMain1 VALUES ({Y}, 3, 1, '{C}-05-10', 'D{Y}2', 'u1', 3000), ({Y}, 3, 2, '{C}-05-11', 'D{Y}2', 'u1', 5000);
INSERT INTO actMain1Ass VALUES ({Y}, 6, 0, 'D{Y}1', 'u3');
INSERT INTO actVisa VALUES ({Y}, 1, 1, 'P1', {Y}, 'O1', '國內旅費', 6000, '車資', 'F01'), ({Y}, 1, 2, 'P2', {Y}, 'O2', '雜支', 4000, '雜費', 'F02'),
  ({Y}, 2, 1, 'P1', {Y}, 'O1', '國內旅費', 2000, '文具', NULL), ({Y}, 2, 2, 'P2', {Y}, 'O2', '雜支', 3000, '紙張', NULL),
  ({Y}, 3, 1, 'P3', {Y}, 'O3', '設備', 8000, '維修', NULL), ({Y}, 5, 1, 'P1', {Y}, 'O1', '國內旅費', 1000, NULL, NULL),
  ({Y}, 6, 1, 'P3', {Y}, 'O3', '設備', 1000, NULL, NULL);
INSERT INTO actVisaMonth VALUES ({Y}, 2, 1, 12, 1500), ({Y}, 2, 2, 12, 3000);
-- Document 1 has a paid travel payment; document 2 one payment of 500 from line 1.
INSERT INTO actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNoPrv, acpPayNo, acpMonth, acpPayName, acpMoney, acpGroupNo) VALUES
  ({Y}, 1, 0, {Y}, 1, 1, 3, '王小明', 1200, 'G1'), ({Y}, 2, 0, {Y}, 1, 2, 12, '文具行', 500, 'G2');
INSERT INTO actPayVisa VALUES ({Y}, 1, {Y}, 1, 1, 1200, NULL), ({Y}, 2, {Y}, 1, 1, 500, NULL);
INSERT INTO actPayTrl VALUES ({Y}, 1, 0, 0, {Y}, 1, 1, '總務處', '王小明', 'E01', '7職等', '科員', '開會');
INSERT INTO actPayDtlTrl VALUES ({Y}, 1, 0, 0, 1, {Y}, 1, 1, '{C}-03-10', '台中', '台北', 700), ({Y}, 1, 0, 0, 1, {Y}, 1, 2, '{C}-03-11', '台北', '台中', 500);
INSERT INTO relActTrlData VALUES ({Y}, 1, 0, {Y}, 1, 'AB{Y}');
INSERT INTO cashPay VALUES ({Y}, 1, '{C}-03-20');
INSERT INTO codPayFactory VALUES ('F{Y}', '扣押{Y}公司', '1');
INSERT INTO sysUserBgtUnit VALUES ({Y}, 1, 'D{Y}1');
