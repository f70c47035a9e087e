-- Starting rows the jobs need (plain T-SQL INSERTs).

-- == core (data layer) ==
-- departments (numeric codes: UCActVisa filters its department table with an unquoted "dptCode=" & code)
INSERT INTO codDepartName (dptCode, dptName, dptStopDate, dptSort) VALUES ('101', N'總務處', NULL, 1);
INSERT INTO codDepartName (dptCode, dptName, dptStopDate, dptSort) VALUES ('102', N'資訊中心', NULL, 2);
INSERT INTO codDepartName (dptCode, dptName, dptStopDate, dptSort) VALUES ('103', N'教務處', NULL, 3);
INSERT INTO codDepartName (dptCode, dptName, dptStopDate, dptSort) VALUES ('104', N'會計室', NULL, 4);
-- staff (payKind 1) with phones; A0001/A0002 are the sign-in users' staff codes
INSERT INTO basPayName (payCode, payName, payTel1, payTel2, payKind, dept) VALUES ('A0001', N'系統管理者', '02-2345-6701', NULL, '1', '101');
INSERT INTO basPayName (payCode, payName, payTel1, payTel2, payKind, dept) VALUES ('A0002', N'一般使用者', '02-2345-6702', NULL, '1', '101');
INSERT INTO basPayName (payCode, payName, payTel1, payTel2, payKind, dept) VALUES ('A0003', N'王小明', '02-2345-6703', NULL, '1', '102');
INSERT INTO basPayName (payCode, payName, payTel1, payTel2, payKind, dept) VALUES ('A0004', N'李大華', NULL, '0912-345-678', '1', '103');
-- code tables
INSERT INTO codBaseItems (baiKind, baiCode, baiName) VALUES ('01', '01', N'一般項目');
INSERT INTO codBaseItems (baiKind, baiCode, baiName) VALUES ('01', '02', N'設備項目');
INSERT INTO codProdMethod (pcmCode, pcmName) VALUES ('1', N'公開招標');
INSERT INTO codProdMethod (pcmCode, pcmName) VALUES ('2', N'限制性招標');
INSERT INTO codProdMethod (pcmCode, pcmName) VALUES ('3', N'小額採購');
INSERT INTO codVisaKind (vskCode, vskName, vskProdFlag) VALUES ('1', N'一般簽辦', '0');
INSERT INTO codVisaKind (vskCode, vskName, vskProdFlag) VALUES ('2', N'採購簽辦', '1');
INSERT INTO codVisaKind (vskCode, vskName, vskProdFlag) VALUES ('3', N'財物採購', '1');
INSERT INTO codAccKind (ackCode, ackName) VALUES ('1', N'經常門');
INSERT INTO codAccKind (ackCode, ackName) VALUES ('2', N'資本門');
INSERT INTO codBgtSource (orgCode, orgName) VALUES ('1', N'政府補助');
INSERT INTO codBgtSource (orgCode, orgName) VALUES ('2', N'自籌收入');
INSERT INTO codLocalAuditName (lanCode, lanName) VALUES ('1', N'會計室查核');
INSERT INTO codLocalAuditName (lanCode, lanName) VALUES ('2', N'秘書室查核');
INSERT INTO codPlanCategory (plnCateCode, plnCateName) VALUES ('11', N'人事費');
INSERT INTO codPlanCategory (plnCateCode, plnCateName) VALUES ('12', N'一般計畫');
INSERT INTO codPlanCategory (plnCateCode, plnCateName) VALUES ('22', N'專案計畫');
-- budget codes of ROC years 115 and 116 (Default_Year follows today's date): businesses, one plan per department with its amount, outlay codes and the plans' outlay amounts
INSERT INTO codBizCode (codCodeVer, bizCode, bizName) VALUES (115, 'B01', N'行政業務');
INSERT INTO codBizCode (codCodeVer, bizCode, bizName) VALUES (115, 'B02', N'資訊業務');
INSERT INTO plnPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnAliasNo, plnCategory, bizCode, dptCode, plnMoney, plnStopDate) VALUES (115, 'P101', N'總務行政計畫', 'A1', '12', 'B01', '101', 500000, NULL);
INSERT INTO plnPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnAliasNo, plnCategory, bizCode, dptCode, plnMoney, plnStopDate) VALUES (115, 'P102', N'資訊設備計畫', 'A2', '22', 'B02', '102', 800000, NULL);
INSERT INTO plnPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnAliasNo, plnCategory, bizCode, dptCode, plnMoney, plnStopDate) VALUES (115, 'P103', N'教學計畫', 'A3', '12', 'B01', '103', 300000, NULL);
INSERT INTO plnPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnAliasNo, plnCategory, bizCode, dptCode, plnMoney, plnStopDate) VALUES (115, 'P104', N'會計業務計畫', 'A4', '12', 'B01', '104', 100000, NULL);
INSERT INTO oulOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName) VALUES (115, '511', N'辦公用品');
INSERT INTO oulOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName) VALUES (115, '521', N'設備維護');
INSERT INTO oulOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName) VALUES (115, '746', N'資訊設備');
INSERT INTO plnPlanOutlay (codCodeVer, plnPlanCode, oulOutlayCode, pooMoney) VALUES (115, 'P101', '511', 200000);
INSERT INTO plnPlanOutlay (codCodeVer, plnPlanCode, oulOutlayCode, pooMoney) VALUES (115, 'P101', '521', 300000);
INSERT INTO plnPlanOutlay (codCodeVer, plnPlanCode, oulOutlayCode, pooMoney) VALUES (115, 'P102', '521', 300000);
INSERT INTO plnPlanOutlay (codCodeVer, plnPlanCode, oulOutlayCode, pooMoney) VALUES (115, 'P102', '746', 500000);
INSERT INTO plnPlanOutlay (codCodeVer, plnPlanCode, oulOutlayCode, pooMoney) VALUES (115, 'P103', '511', 300000);
INSERT INTO plnPlanOutlay (codCodeVer, plnPlanCode, oulOutlayCode, pooMoney) VALUES (115, 'P104', '511', 100000);
INSERT INTO codBizCode (codCodeVer, bizCode, bizName) VALUES (116, 'B01', N'行政業務');
INSERT INTO codBizCode (codCodeVer, bizCode, bizName) VALUES (116, 'B02', N'資訊業務');
INSERT INTO plnPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnAliasNo, plnCategory, bizCode, dptCode, plnMoney, plnStopDate) VALUES (116, 'P101', N'總務行政計畫', 'A1', '12', 'B01', '101', 500000, NULL);
INSERT INTO plnPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnAliasNo, plnCategory, bizCode, dptCode, plnMoney, plnStopDate) VALUES (116, 'P102', N'資訊設備計畫', 'A2', '22', 'B02', '102', 800000, NULL);
INSERT INTO plnPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnAliasNo, plnCategory, bizCode, dptCode, plnMoney, plnStopDate) VALUES (116, 'P103', N'教學計畫', 'A3', '12', 'B01', '103', 300000, NULL);
INSERT INTO plnPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnAliasNo, plnCategory, bizCode, dptCode, plnMoney, plnStopDate) VALUES (116, 'P104', N'會計業務計畫', 'A4', '12', 'B01', '104', 100000, NULL);
INSERT INTO oulOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName) VALUES (116, '511', N'辦公用品');
INSERT INTO oulOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName) VALUES (116, '521', N'設備維護');
INSERT INTO oulOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName) VALUES (116, '746', N'資訊設備');
INSERT INTO plnPlanOutlay (codCodeVer, plnPlanCode, oulOutlayCode, pooMoney) VALUES (116, 'P101', '511', 200000);
INSERT INTO plnPlanOutlay (codCodeVer, plnPlanCode, oulOutlayCode, pooMoney) VALUES (116, 'P101', '521', 300000);
INSERT INTO plnPlanOutlay (codCodeVer, plnPlanCode, oulOutlayCode, pooMoney) VALUES (116, 'P102', '521', 300000);
INSERT INTO plnPlanOutlay (codCodeVer, plnPlanCode, oulOutlayCode, pooMoney) VALUES (116, 'P102', '746', 500000);
INSERT INTO plnPlanOutlay (codCodeVer, plnPlanCode, oulOutlayCode, pooMoney) VALUES (116, 'P103', '511', 300000);
INSERT INTO plnPlanOutlay (codCodeVer, plnPlanCode, oulOutlayCode, pooMoney) VALUES (116, 'P104', '511', 100000);

-- == budget (rules) ==
-- last year's (ROC 114) budget, applications with budget lines, payments, and power over budget units,
-- for the budget and approval rules (tests/RulesTests.vb):
-- plan P101 (101) / outlay 511 budget 1,200, used 1,000 by R114001; R114002 (work unit 102, unit-approved)
-- uses 102's plan P102 and 101's P101; R114001 has a payment approved by accounting, R114002 one not yet
INSERT INTO plnPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnAliasNo, plnCategory, bizCode, dptCode, plnMoney) VALUES (114, 'P101', N'總務行政計畫', 'A1', '12', 'B01', '101', 2000);
INSERT INTO plnPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnAliasNo, plnCategory, bizCode, dptCode, plnMoney) VALUES (114, 'P102', N'資訊設備計畫', 'A2', '22', 'B02', '102', 1000);
INSERT INTO plnPlanOutlay (codCodeVer, plnPlanCode, oulOutlayCode, pooMoney) VALUES (114, 'P101', '511', 1200);
INSERT INTO plnPlanOutlay (codCodeVer, plnPlanCode, oulOutlayCode, pooMoney) VALUES (114, 'P101', '521', 800);
INSERT INTO plnPlanOutlay (codCodeVer, plnPlanCode, oulOutlayCode, pooMoney) VALUES (114, 'P102', '511', 1000);
INSERT INTO actMain (acmYear, acmNo, acmKidNum, acmMonth, acmWordNum, acmWorkUnitNo, acmBgtUnitNo, acmMarkDate, acmMoney, acmMemo, acmUnitPassFlag, acmPassFlag) VALUES (114, 1, 'Prod', 3, 'R114001', '101', '101', '2025-03-10', 1000, N'設備採購', '1', '1');
INSERT INTO actMain (acmYear, acmNo, acmKidNum, acmMonth, acmWordNum, acmWorkUnitNo, acmBgtUnitNo, acmMarkDate, acmMoney, acmMemo, acmUnitPassFlag, acmPassFlag) VALUES (114, 2, 'Prod', 5, 'R114002', '102', '102', '2025-05-20', 1300, N'教材印製', '1', '0');
INSERT INTO actVisa (acmYear, acmNo, acvNo, acmNoPrv, acvBgtYear, acvBgtDepCode, acvOutlayYear, acvPlanCode, acvOutlayCode, acvMoney) VALUES (114, 1, 1, 1, 114, '101', 114, 'P101', '511', 1000);
INSERT INTO actVisa (acmYear, acmNo, acvNo, acmNoPrv, acvBgtYear, acvBgtDepCode, acvOutlayYear, acvPlanCode, acvOutlayCode, acvMoney) VALUES (114, 2, 1, 2, 114, '102', 114, 'P102', '511', 800);
INSERT INTO actVisa (acmYear, acmNo, acvNo, acmNoPrv, acvBgtYear, acvBgtDepCode, acvOutlayYear, acvPlanCode, acvOutlayCode, acvMoney) VALUES (114, 2, 2, 2, 114, '101', 114, 'P101', '521', 500);
INSERT INTO actPay (acmYear, acmNo, acpPayNo, acmNo1, acpYear, acpMoney, acpUnitPassFlag, acpPassFlag) VALUES (114, 1, 1, 0, 114, 1000, '1', '1');
INSERT INTO actPay (acmYear, acmNo, acpPayNo, acmNo1, acpYear, acpMoney, acpUnitPassFlag, acpPassFlag) VALUES (114, 2, 1, 0, 114, 600, '1', '0');
INSERT INTO actPowerDep (usrSysNo, usePowerNo, dptCode) VALUES (1, 1, '101');
INSERT INTO actPowerDep (usrSysNo, usePowerNo, dptCode) VALUES (1, 1, '102');
INSERT INTO actPowerDep (usrSysNo, usePowerNo, dptCode) VALUES (2, 1, '101');

-- == panels (product lines) ==

-- == users & menus ==
-- sign-in: admin / admin123 (level 1: approval-state checks bypassed), staff / staff123 (level 9)
INSERT INTO sysBaseUser (usrSysNo, usrLoginID, usrPassword, usrName, usrAlias, payCode, usrUnitNo, usrRankNo, usrTeamNo, usrTeamName, usrLevel) VALUES (1, 'admin', 'admin123', N'系統管理者', 'admin', 'A0001', '101', '01', 'T1', N'第一組', 1);
INSERT INTO sysBaseUser (usrSysNo, usrLoginID, usrPassword, usrName, usrAlias, payCode, usrUnitNo, usrRankNo, usrTeamNo, usrTeamName, usrLevel) VALUES (2, 'staff', 'staff123', N'一般使用者', 'staff', 'A0002', '101', '05', 'T1', N'第一組', 9);
INSERT INTO sysParam (prmName, prmValue) VALUES ('LockDate', '2025/01/01');

-- == main menus ==
-- main application pages, one entry per mode their jobs need (mod: 5 department, 3 secretary, 2 accounting approval)
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuAlias, mnuUrl, mnuMode, mnuSort) VALUES (101, N'動支申請', NULL, 'UI.ActProdApply.Web/FrmActApply.aspx', 'mod=1&AcmKidNum=Prod&AllowAdd=1', 101);
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuAlias, mnuUrl, mnuMode, mnuSort) VALUES (102, N'動支申請-單位主管審核', NULL, 'UI.ActProdApply.Web/FrmActApply.aspx', 'mod=5&AcmKidNum=Prod&AllowAdd=1', 102);
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuAlias, mnuUrl, mnuMode, mnuSort) VALUES (103, N'動支申請-秘書室複核', NULL, 'UI.ActProdApply.Web/FrmActApply.aspx', 'mod=3&AcmKidNum=Prod&AllowAdd=0', 103);
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuAlias, mnuUrl, mnuMode, mnuSort) VALUES (104, N'動支申請-會計室審核', NULL, 'UI.ActProdApply.Web/FrmActApply.aspx', 'mod=2&AcmKidNum=Prod&AllowAdd=1', 104);
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuAlias, mnuUrl, mnuMode, mnuSort) VALUES (111, N'動支申請(Cysalin)', NULL, 'UI.ActProdApply.Web/FrmCysalinApply.aspx', 'mod=1&AcmKidNum=Cysalin&AllowAdd=1', 111);
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuAlias, mnuUrl, mnuMode, mnuSort) VALUES (112, N'動支申請(Cysalin)-單位主管審核', NULL, 'UI.ActProdApply.Web/FrmCysalinApply.aspx', 'mod=5&AcmKidNum=Cysalin&AllowAdd=1', 112);
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuAlias, mnuUrl, mnuMode, mnuSort) VALUES (113, N'動支申請(Cysalin)-秘書室複核', NULL, 'UI.ActProdApply.Web/FrmCysalinApply.aspx', 'mod=3&AcmKidNum=Cysalin&AllowAdd=0', 113);
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuAlias, mnuUrl, mnuMode, mnuSort) VALUES (114, N'動支申請(Cysalin)-會計室審核', NULL, 'UI.ActProdApply.Web/FrmCysalinApply.aspx', 'mod=2&AcmKidNum=Cysalin&AllowAdd=1', 114);

-- == sub menus ==
-- re-sign (再簽) pages, one entry per mode (mod: 5 department, 3 secretary, 2 accounting approval); FormNameFlag=1 on FrmActSubApply
-- lists its own re-signs (those without a form name, UCActMain1); HisListFlag=0: approvers list everyone's applications, not only their own; the flow page's 215 has FlowMod=1 (send to approval)
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuAlias, mnuUrl, mnuMode, mnuSort) VALUES (201, N'動支再簽', NULL, 'UI.ActProdApply.Web/FrmActSubApply.aspx', 'mod=1&AcmKidNum=Prod&FormNameFlag=1', 201);
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuAlias, mnuUrl, mnuMode, mnuSort) VALUES (202, N'動支再簽-單位主管審核', NULL, 'UI.ActProdApply.Web/FrmActSubApply.aspx', 'mod=5&AcmKidNum=Prod&FormNameFlag=1&HisListFlag=0', 202);
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuAlias, mnuUrl, mnuMode, mnuSort) VALUES (203, N'動支再簽-秘書室複核', NULL, 'UI.ActProdApply.Web/FrmActSubApply.aspx', 'mod=3&AcmKidNum=Prod&FormNameFlag=1&HisListFlag=0', 203);
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuAlias, mnuUrl, mnuMode, mnuSort) VALUES (204, N'動支再簽-會計室審核', NULL, 'UI.ActProdApply.Web/FrmActSubApply.aspx', 'mod=2&AcmKidNum=Prod&FormNameFlag=1&HisListFlag=0', 204);
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuAlias, mnuUrl, mnuMode, mnuSort) VALUES (211, N'動支再簽(簽核表單)', NULL, 'UI.ActProdApply.Web/FrmActProdFlowSubApply.aspx', 'mod=1&AcmKidNum=Prod', 211);
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuAlias, mnuUrl, mnuMode, mnuSort) VALUES (212, N'動支再簽(簽核表單)-單位主管審核', NULL, 'UI.ActProdApply.Web/FrmActProdFlowSubApply.aspx', 'mod=5&AcmKidNum=Prod&HisListFlag=0', 212);
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuAlias, mnuUrl, mnuMode, mnuSort) VALUES (213, N'動支再簽(簽核表單)-秘書室複核', NULL, 'UI.ActProdApply.Web/FrmActProdFlowSubApply.aspx', 'mod=3&AcmKidNum=Prod&HisListFlag=0', 213);
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuAlias, mnuUrl, mnuMode, mnuSort) VALUES (214, N'動支再簽(簽核表單)-會計室審核', NULL, 'UI.ActProdApply.Web/FrmActProdFlowSubApply.aspx', 'mod=2&AcmKidNum=Prod&HisListFlag=0', 214);
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuAlias, mnuUrl, mnuMode, mnuSort) VALUES (215, N'動支再簽(簽核表單)-送簽核', NULL, 'UI.ActProdApply.Web/FrmActProdFlowSubApply.aspx', 'mod=1&AcmKidNum=Prod&FlowMod=1', 215);

-- == flow menus ==
-- the flow variant of the main page; 125 has FlowMod=1 (send to the approval system)
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuAlias, mnuUrl, mnuMode, mnuSort) VALUES (121, N'動支申請(簽核表單)', NULL, 'UI.ActProdApply.Web/FrmActProdFlowApply.aspx', 'mod=1&AcmKidNum=Prod&AllowAdd=1&FormNameFlag=1', 121);
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuAlias, mnuUrl, mnuMode, mnuSort) VALUES (122, N'動支申請(簽核表單)-單位主管審核', NULL, 'UI.ActProdApply.Web/FrmActProdFlowApply.aspx', 'mod=5&AcmKidNum=Prod&AllowAdd=1&FormNameFlag=1', 122);
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuAlias, mnuUrl, mnuMode, mnuSort) VALUES (123, N'動支申請(簽核表單)-秘書室複核', NULL, 'UI.ActProdApply.Web/FrmActProdFlowApply.aspx', 'mod=3&AcmKidNum=Prod&AllowAdd=0&FormNameFlag=1', 123);
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuAlias, mnuUrl, mnuMode, mnuSort) VALUES (124, N'動支申請(簽核表單)-會計室審核', NULL, 'UI.ActProdApply.Web/FrmActProdFlowApply.aspx', 'mod=2&AcmKidNum=Prod&AllowAdd=0&FormNameFlag=1', 124);
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuAlias, mnuUrl, mnuMode, mnuSort) VALUES (125, N'動支申請(簽核表單)-送簽核', NULL, 'UI.ActProdApply.Web/FrmActProdFlowApply.aspx', 'mod=1&AcmKidNum=Prod&AllowAdd=1&FormNameFlag=1&FlowMod=1', 125);
