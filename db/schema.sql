-- Schema of the program's database (plain T-SQL, as SQL Server takes it).
-- The SQL Server stand-in (stubs/SqlServer) loads it into a fresh database at start.

-- == core (data layer) ==
-- applications (動支), key acmYear (ROC year) + acmNo; acmWordNum is the displayed number
CREATE TABLE actMain (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acmKidNum nvarchar(20) NULL,
    acmMonth int NULL,
    acmDay int NULL,
    acmOulDate nvarchar(20) NULL,
    acmDataKind nvarchar(10) NULL,
    acmBgtUnitNo nvarchar(10) NULL,
    acmWordNum nvarchar(20) NULL,
    acmWordNumSubNo nvarchar(10) NULL,
    acmTopWordNum nvarchar(20) NULL,
    acmSourWordNum nvarchar(20) NULL,
    acmMarkDate datetime NULL,
    acmTeaCode nvarchar(10) NULL,
    acmLoginDepNo nvarchar(10) NULL,
    acmEmpNo nvarchar(10) NULL,
    acmWorkUnitNo nvarchar(10) NULL,
    acmWorkUserNo nvarchar(30) NULL,
    acmMoney decimal(18, 2) NULL,
    acmMemo nvarchar(max) NULL,
    acmSubMemo nvarchar(max) NULL,
    acmDocFlag char(1) NULL,
    acmAllowanceFlag char(1) NULL,
    acmSeparateFlag char(1) NULL,
    acmPayName nvarchar(100) NULL,
    acmReturnFlag char(1) NULL,
    acmCaseManagerNo nvarchar(30) NULL,
    acmEtcPayment char(1) NULL,
    acmAutoPrePayFlag char(1) NULL,
    acmAutoBidFlag char(1) NULL,
    acmProdDepCode nvarchar(10) NULL,
    acmProdDepName nvarchar(50) NULL,
    acmVisaKindCode nvarchar(10) NULL,
    acmProdMethodCode nvarchar(10) NULL,
    acmBaseItemsKindCode nvarchar(10) NULL,
    acmProdVisaKind nvarchar(10) NULL,
    acmProdLevelKind nvarchar(10) NULL,
    acmProdKind nvarchar(10) NULL,
    acpPayHour nvarchar(10) NULL,
    acpReturnDate nvarchar(20) NULL,
    acpPrePayDate nvarchar(20) NULL,
    acmRequireDepCode nvarchar(10) NULL,
    acmRequireUserName nvarchar(30) NULL,
    acmRequireDate nvarchar(20) NULL,
    acmCateGrpFlag char(1) NULL,
    acmSelfProdFlag char(1) NULL,
    acmReserveFlag char(1) NULL,
    acmReserveWordNum nvarchar(20) NULL,
    acmActKind nvarchar(10) NULL,
    acmBgtKind char(1) NULL,
    acmExt nvarchar(50) NULL,
    acmFimPK nvarchar(50) NULL,
    acmFormName nvarchar(20) NULL,
    acmAddInMisFlag char(1) NULL,
    BPMAccount nvarchar(50) NULL,
    BPMDisplayName nvarchar(50) NULL,
    BPMFlag char(1) NULL,
    acmUnitPassFlag char(1) NULL,
    acmUnitPassDate datetime NULL,
    acmUnitPassUser nvarchar(50) NULL,
    acmUnitPassMemo nvarchar(200) NULL,
    acmUnitPassMoney decimal(18, 2) NULL,
    acmPassFlag char(1) NULL,
    acmPassDate datetime NULL,
    acmPassUser nvarchar(50) NULL,
    acmPassMemo nvarchar(200) NULL,
    acmPassMoney decimal(18, 2) NULL,
    acmSecrearyFlag char(1) NULL,
    acmSecrearyDate datetime NULL,
    acmSecrearyUser nvarchar(50) NULL,
    acmProdNum nvarchar(20) NULL,
    acmCreateDate datetime NULL,
    acmCreateUser nvarchar(30) NULL,
    acmUpdateDate datetime NULL,
    acmUpdateUser nvarchar(30) NULL,
    acmUpdateStamp nvarchar(20) NULL,
    PRIMARY KEY (acmYear, acmNo)
);
-- re-signs (再簽) of an application: acmNo = the application's acmNo
CREATE TABLE actMain1 (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acmNo1 int NOT NULL,
    acmKidNum nvarchar(20) NULL,
    acmMonth int NULL,
    acmDay int NULL,
    acmMarkDate datetime NULL,
    acmBgtUnitNo nvarchar(10) NULL,
    acmTeaCode nvarchar(10) NULL,
    acmLoginDepNo nvarchar(10) NULL,
    acmEmpNo nvarchar(10) NULL,
    acmWorkUnitNo nvarchar(10) NULL,
    acmWorkUserNo nvarchar(30) NULL,
    acmMoney decimal(18, 2) NULL,
    acmMemo nvarchar(max) NULL,
    acmSubMemo nvarchar(max) NULL,
    acmSubCat nvarchar(10) NULL,
    acmDocFlag char(1) NULL,
    acmAllowanceFlag char(1) NULL,
    acmSeparateFlag char(1) NULL,
    acmPayName nvarchar(100) NULL,
    acmReturnFlag char(1) NULL,
    acmEtcPayment char(1) NULL,
    acmAutoPrePayFlag char(1) NULL,
    acmAutoBidFlag char(1) NULL,
    acmProdDepCode nvarchar(10) NULL,
    acmVisaKindCode nvarchar(10) NULL,
    acmProdMethodCode nvarchar(10) NULL,
    acmBaseItemsKindCode nvarchar(10) NULL,
    acmProdVisaKind nvarchar(10) NULL,
    acmProdLevelKind nvarchar(10) NULL,
    acmProdKind nvarchar(10) NULL,
    acpPayHour nvarchar(10) NULL,
    acpReturnDate nvarchar(20) NULL,
    acpPrePayDate nvarchar(20) NULL,
    acmRequireDepCode nvarchar(10) NULL,
    acmRequireUserName nvarchar(30) NULL,
    acmRequireDate nvarchar(20) NULL,
    acmCateGrpFlag char(1) NULL,
    acmExt nvarchar(50) NULL,
    acmFimPK nvarchar(50) NULL,
    acmFormName nvarchar(20) NULL,
    acmAddInMisFlag char(1) NULL,
    BPMAccount nvarchar(50) NULL,
    BPMDisplayName nvarchar(50) NULL,
    BPMFlag char(1) NULL,
    acmUnitPassFlag char(1) NULL,
    acmUnitPassDate datetime NULL,
    acmUnitPassUser nvarchar(50) NULL,
    acmUnitPassMemo nvarchar(200) NULL,
    acmUnitPassMoney decimal(18, 2) NULL,
    acmPassFlag char(1) NULL,
    acmPassDate datetime NULL,
    acmPassUser nvarchar(50) NULL,
    acmPassMemo nvarchar(200) NULL,
    acmPassMoney decimal(18, 2) NULL,
    acmSecrearyFlag char(1) NULL,
    acmSecrearyDate datetime NULL,
    acmSecrearyUser nvarchar(50) NULL,
    acmCreateDate datetime NULL,
    acmCreateUser nvarchar(30) NULL,
    acmUpdateDate datetime NULL,
    acmUpdateUser nvarchar(30) NULL,
    PRIMARY KEY (acmYear, acmNo, acmNo1)
);
-- bid data made automatically (自動編陪同核定) for an application (acmNo1 = 0) or a re-sign
CREATE TABLE actMain2 (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acmNo1 int NOT NULL,
    acmMoney decimal(18, 2) NULL,
    acmUnitPassFlag char(1) NULL,
    acmUnitPassDate datetime NULL,
    acmUnitPassUser nvarchar(50) NULL,
    acmUnitPassMemo nvarchar(200) NULL,
    acmUnitPassMoney decimal(18, 2) NULL,
    acmPassFlag char(1) NULL,
    acmPassDate datetime NULL,
    acmPassUser nvarchar(50) NULL,
    acmPassMemo nvarchar(200) NULL,
    acmPassMoney decimal(18, 2) NULL,
    acmReadyFlag char(1) NULL,
    acmCreateDate datetime NULL,
    PRIMARY KEY (acmYear, acmNo, acmNo1)
);
-- stage of an application / re-sign: ready for the next stage once approved by accounting
CREATE TABLE actMainStage (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    stgReadyFlag char(1) NULL,
    stgDate datetime NULL,
    PRIMARY KEY (acmYear, acmNo)
);
CREATE TABLE actMain1Stage (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acmNo1 int NOT NULL,
    stgReadyFlag char(1) NULL,
    stgDate datetime NULL,
    PRIMARY KEY (acmYear, acmNo, acmNo1)
);
-- units an application is assigned to besides its work unit (alias MA in the list query)
CREATE TABLE actMainAss (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    assWorkUnitNo nvarchar(10) NOT NULL,
    PRIMARY KEY (acmYear, acmNo, assWorkUnitNo)
);
-- budget lines of an application (UCActVisa); actVisaMore holds the lines on next year's budget
CREATE TABLE actVisa (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acvNo int NOT NULL,
    acmNoPrv int NULL,
    acvNextYearFlag nvarchar(10) NULL,
    acvBgtYear int NULL,
    acvBgtMonth int NULL,
    acvAccKind nvarchar(10) NULL,
    acvBgtSourceCode nvarchar(10) NULL,
    acvBgtDepCode nvarchar(10) NULL,
    acvOutlayYear int NULL,
    acvBizCode nvarchar(20) NULL,
    acvPlanCateCode nvarchar(10) NULL,
    acvPlanCode nvarchar(20) NULL,
    acvOutlayCode nvarchar(20) NULL,
    acvMoney decimal(18, 2) NULL,
    acvDateMemo nvarchar(50) NULL,
    acvMemo nvarchar(200) NULL,
    acvPrePayFlag char(1) NULL,
    Inspect nvarchar(10) NULL,
    acvCostKind nvarchar(10) NULL,
    PRIMARY KEY (acmYear, acmNo, acvNo)
);
CREATE TABLE actVisaMore (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acvNo int NOT NULL,
    acmNoPrv int NULL,
    acvNextYearFlag nvarchar(10) NULL,
    acvBgtYear int NULL,
    acvBgtMonth int NULL,
    acvAccKind nvarchar(10) NULL,
    acvBgtSourceCode nvarchar(10) NULL,
    acvBgtDepCode nvarchar(10) NULL,
    acvOutlayYear int NULL,
    acvBizCode nvarchar(20) NULL,
    acvPlanCateCode nvarchar(10) NULL,
    acvPlanCode nvarchar(20) NULL,
    acvOutlayCode nvarchar(20) NULL,
    acvMoney decimal(18, 2) NULL,
    acvDateMemo nvarchar(50) NULL,
    acvMemo nvarchar(200) NULL,
    acvPrePayFlag char(1) NULL,
    Inspect nvarchar(10) NULL,
    acvCostKind nvarchar(10) NULL,
    PRIMARY KEY (acmYear, acmNo, acvNo)
);
-- budget lines of a re-sign (UCActVisa1): acvNo = the actVisa line, acvNo1 = its split number
CREATE TABLE actVisa1 (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acvNo int NOT NULL,
    acmNo1 int NOT NULL,
    acvNo1 int NOT NULL,
    acmNoPrv int NULL,
    acvNextYearFlag nvarchar(10) NULL,
    acvBgtYear int NULL,
    acvBgtMonth int NULL,
    acvPlanCode nvarchar(20) NULL,
    acvOutlayYear int NULL,
    acvOutlayCode nvarchar(20) NULL,
    acvBgtSourceCode nvarchar(10) NULL,
    acvAccKind nvarchar(10) NULL,
    acvBizCode nvarchar(20) NULL,
    acvPrePayFlag char(1) NULL,
    acvMoney decimal(18, 2) NULL,
    acvMemo nvarchar(200) NULL,
    acvFinalKind nvarchar(10) NULL,
    acvFinalDate nvarchar(20) NULL,
    acvAdjustMoney decimal(18, 2) NULL,
    Inspect nvarchar(10) NULL,
    acvBgtDepCode nvarchar(10) NULL,
    acvCostKind nvarchar(10) NULL,
    acvPlanCateCode nvarchar(10) NULL,
    PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1)
);
CREATE TABLE actVisa1More (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acvNo int NOT NULL,
    acmNo1 int NOT NULL,
    acvNo1 int NOT NULL,
    acmNoPrv int NULL,
    acvNextYearFlag nvarchar(10) NULL,
    acvBgtYear int NULL,
    acvBgtMonth int NULL,
    acvPlanCode nvarchar(20) NULL,
    acvOutlayYear int NULL,
    acvOutlayCode nvarchar(20) NULL,
    acvBgtSourceCode nvarchar(10) NULL,
    acvAccKind nvarchar(10) NULL,
    acvBizCode nvarchar(20) NULL,
    acvPrePayFlag char(1) NULL,
    acvMoney decimal(18, 2) NULL,
    acvMemo nvarchar(200) NULL,
    acvFinalKind nvarchar(10) NULL,
    acvFinalDate nvarchar(20) NULL,
    acvAdjustMoney decimal(18, 2) NULL,
    Inspect nvarchar(10) NULL,
    acvBgtDepCode nvarchar(10) NULL,
    acvCostKind nvarchar(10) NULL,
    acvPlanCateCode nvarchar(10) NULL,
    PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1)
);
-- bid lines of an application or re-sign
CREATE TABLE actVisa2 (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acmNo1 int NOT NULL,
    acvNo int NOT NULL,
    av2Money decimal(18, 2) NULL,
    PRIMARY KEY (acmYear, acmNo, acmNo1, acvNo)
);
-- payments (請款 / 暫付); acpAutoFlag = 1 for the temporary payment made automatically
CREATE TABLE actPay (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acpPayNo int NOT NULL,
    acmNo1 int NULL,
    acpYear int NULL,
    acpAutoFlag char(1) NULL,
    acpBidFlag char(1) NULL,
    acpMoney decimal(18, 2) NULL,
    acpUnitPassFlag char(1) NULL,
    acpUnitPassDate datetime NULL,
    acpUnitPassUser nvarchar(50) NULL,
    acpUnitPassMoney decimal(18, 2) NULL,
    acpPassFlag char(1) NULL,
    acpPassDate datetime NULL,
    acpPassUser nvarchar(50) NULL,
    acpPassMemo nvarchar(200) NULL,
    acpPassMoney decimal(18, 2) NULL,
    acpReadyFlag char(1) NULL,
    acpCreateDate datetime NULL,
    PRIMARY KEY (acmYear, acmNo, acpPayNo)
);
-- budget lines paid by a payment
CREATE TABLE actPayVisa (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acpPayNo int NOT NULL,
    acvNo int NOT NULL,
    acmNoPrv int NULL,
    acmNo1 int NULL,
    apvMoney decimal(18, 2) NULL,
    PRIMARY KEY (acmYear, acmNo, acpPayNo, acvNo)
);
-- departments; dptStopDate: not offered after that date
CREATE TABLE codDepartName (
    dptCode nvarchar(10) NOT NULL PRIMARY KEY,
    dptName nvarchar(50) NOT NULL,
    dptStopDate datetime NULL,
    dptSort int NULL
);
-- staff (payKind 1) and other payees; dept = codDepartName.dptCode
CREATE TABLE basPayName (
    payCode nvarchar(10) NOT NULL PRIMARY KEY,
    payName nvarchar(30) NOT NULL,
    payTel1 nvarchar(30) NULL,
    payTel2 nvarchar(30) NULL,
    payKind char(1) NULL,
    dept nvarchar(10) NULL
);
-- departments whose budget a user may use (chkPower), per power number
CREATE TABLE actPowerDep (
    usrSysNo int NOT NULL,
    usePowerNo int NOT NULL,
    dptCode nvarchar(10) NOT NULL,
    PRIMARY KEY (usrSysNo, usePowerNo, dptCode)
);
-- code tables
CREATE TABLE codBaseItems (
    baiKind nvarchar(10) NOT NULL,
    baiCode nvarchar(10) NOT NULL,
    baiName nvarchar(50) NOT NULL,
    PRIMARY KEY (baiKind, baiCode)
);
CREATE TABLE codProdMethod (
    pcmCode nvarchar(10) NOT NULL PRIMARY KEY,
    pcmName nvarchar(50) NOT NULL
);
-- vskProdFlag 1: offered for product applications
CREATE TABLE codVisaKind (
    vskCode nvarchar(10) NOT NULL PRIMARY KEY,
    vskName nvarchar(50) NOT NULL,
    vskProdFlag char(1) NULL
);
CREATE TABLE codAccKind (
    ackCode nvarchar(10) NOT NULL PRIMARY KEY,
    ackName nvarchar(50) NOT NULL
);
CREATE TABLE codBgtSource (
    orgCode nvarchar(10) NOT NULL PRIMARY KEY,
    orgName nvarchar(50) NOT NULL
);
CREATE TABLE codLocalAuditName (
    lanCode nvarchar(10) NOT NULL PRIMARY KEY,
    lanName nvarchar(50) NOT NULL
);
CREATE TABLE codPlanCategory (
    plnCateCode nvarchar(10) NOT NULL PRIMARY KEY,
    plnCateName nvarchar(50) NOT NULL
);
-- outlay codes an application kind may use, per outlay year
CREATE TABLE codActKidOutlayCode (
    acmKidNum nvarchar(20) NOT NULL,
    acvOutlayYear int NOT NULL,
    acvOutlayCode nvarchar(20) NOT NULL,
    PRIMARY KEY (acmKidNum, acvOutlayYear, acvOutlayCode)
);
-- budget codes per code version (= ROC budget year): businesses, plans of a department, outlay codes, and the plans' outlay amounts
CREATE TABLE codBizCode (
    codCodeVer int NOT NULL,
    bizCode nvarchar(20) NOT NULL,
    bizName nvarchar(100) NOT NULL,
    PRIMARY KEY (codCodeVer, bizCode)
);
CREATE TABLE plnPlanCode (
    codCodeVer int NOT NULL,
    plnPlanCode nvarchar(20) NOT NULL,
    plnPlanName nvarchar(100) NOT NULL,
    plnAliasNo nvarchar(20) NULL,
    plnCategory nvarchar(10) NULL,
    bizCode nvarchar(20) NULL,
    dptCode nvarchar(10) NOT NULL,
    plnMoney decimal(18, 2) NULL,
    plnStopDate datetime NULL,
    PRIMARY KEY (codCodeVer, plnPlanCode)
);
CREATE TABLE oulOutlayCode (
    codCodeVer int NOT NULL,
    oulOutlayCode nvarchar(20) NOT NULL,
    oulOutlayName nvarchar(100) NOT NULL,
    PRIMARY KEY (codCodeVer, oulOutlayCode)
);
CREATE TABLE plnPlanOutlay (
    codCodeVer int NOT NULL,
    plnPlanCode nvarchar(20) NOT NULL,
    oulOutlayCode nvarchar(20) NOT NULL,
    pooMoney decimal(18, 2) NULL,
    PRIMARY KEY (codCodeVer, plnPlanCode, oulOutlayCode)
);
-- budget reserved (預框) by an application with acmReserveFlag 1, per budget code (web/SQLFiles/*ReserveData.txt);
-- later applications draw on it through actMain.acmReserveWordNum
CREATE TABLE actReserve (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acmWordNum nvarchar(20) NULL,
    acvBizCode nvarchar(20) NOT NULL,
    acvPlanCode nvarchar(20) NOT NULL,
    acvOutlayCode nvarchar(20) NOT NULL,
    ReserveMoney decimal(18, 2) NULL,
    PRIMARY KEY (acmYear, acmNo, acvBizCode, acvPlanCode, acvOutlayCode)
);
-- attachment group of a menu entry (none here: the attachment panels are left out)
CREATE TABLE attGroupItem (
    atkCode nvarchar(20) NOT NULL PRIMARY KEY,
    mnuName nvarchar(50) NOT NULL
);

-- == budget (rules) ==
-- The budgets compared are core's plnPlanOutlay.pooMoney (plan x outlay code per code version) and
-- plnPlanCode.plnMoney (plan total); the power over budget units is core's actPowerDep.
-- budget figures of the plans' outlay codes (pooMoney) and the lines' money on them, dated tmpDate,
-- one batch (tmpBatNo) per CheckBudget.SaveToTmpTable call
CREATE TABLE bgtCheckTmp (
    tmpBatNo nvarchar(32) NOT NULL,
    tmpDate datetime NOT NULL,
    codCodeVer int NOT NULL,
    dptCode nvarchar(10) NOT NULL,
    plnPlanCode nvarchar(20) NOT NULL,
    oulOutlayCode nvarchar(20) NOT NULL,
    pooMoney decimal(18, 2) NULL,
    tmpUsedMoney decimal(18, 2) NOT NULL,
    PRIMARY KEY (tmpBatNo, plnPlanCode, oulOutlayCode, codCodeVer)
);

-- == panels (product lines) ==
-- product totals and quotation approval (secretary) of an application (acmNo1 = 0) or of one re-sign (acmNo1 > 0): UCActMainProd
CREATE TABLE actMainProd (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acmNo1 int NOT NULL DEFAULT 0,
    acmProdFac nvarchar(200) NULL,
    acmProdFac1 nvarchar(50) NULL,
    acmProdFac2 nvarchar(50) NULL,
    acmProdFac3 nvarchar(50) NULL,
    acmProdMoney decimal(18, 2) NULL,
    acmProdMoney1 decimal(18, 2) NULL,
    acmProdMoney2 decimal(18, 2) NULL,
    acmProdMoney3 decimal(18, 2) NULL,
    acmProdQty decimal(18, 2) NULL,
    acmQuotDate nvarchar(10) NULL,
    acmProdAssFlag char(1) NULL,
    acmProdAssDate datetime NULL,
    acmProdAssUser nvarchar(30) NULL,
    PRIMARY KEY (acmYear, acmNo, acmNo1)
);
-- product lines of the same record: UCProdApply
CREATE TABLE actMainProdItem (
    acmYear int NOT NULL,
    acmNo int NOT NULL,
    acmNo1 int NOT NULL DEFAULT 0,
    prdNo int NOT NULL,
    prdName nvarchar(100) NULL,
    prdFac nvarchar(50) NULL,
    prdQty decimal(18, 2) NULL,
    prdPrice decimal(18, 2) NULL,
    prdMoney decimal(18, 2) NULL,
    PRIMARY KEY (acmYear, acmNo, acmNo1, prdNo)
);

-- == attachments ==
-- files of an attachment set (Sys.FileUploadManager): fileKey = the set's key kept with the record (actMain.acmFimPK),
-- fileContent = the file as base64 text
CREATE TABLE sysAttachFile (
    fileNo int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    fileKey nvarchar(50) NOT NULL,
    fileName nvarchar(260) NOT NULL,
    fileSize int NOT NULL,
    fileContent nvarchar(max) NULL,
    createUserName nvarchar(30) NULL,
    createUserNo int NULL,
    createDate datetime NOT NULL
);

-- == users & menus ==
-- signed-in users (start page); usrName = Default_UserName, payCode = staff code (Default_UserNo), usrUnitNo = codDepartName.dptCode
CREATE TABLE sysBaseUser (
    usrSysNo int NOT NULL PRIMARY KEY,
    usrLoginID nvarchar(30) NOT NULL,
    usrPassword nvarchar(50) NOT NULL,
    usrName nvarchar(30) NOT NULL,
    usrAlias nvarchar(50) NULL,
    payCode nvarchar(10) NULL,
    usrUnitNo nvarchar(10) NULL,
    usrRankNo nvarchar(10) NULL,
    usrTeamNo nvarchar(10) NULL,
    usrTeamName nvarchar(30) NULL,
    usrLevel int NULL
);
-- menu entries: pages are opened with ?MenuID=<PK_MnuNo>; mnuMode is the "mod=2&AcmKidNum=...&..." string
CREATE TABLE sysMenu (
    PK_MnuNo int NOT NULL PRIMARY KEY,
    mnuName nvarchar(50) NOT NULL,
    mnuAlias nvarchar(50) NULL,
    mnuUrl nvarchar(200) NOT NULL,
    mnuMode nvarchar(400) NULL,
    mnuSort int NULL
);
-- settings of the program kept in the database: prmName 'LockDate' = the lock date (yyyy/MM/dd), Session LockDate
CREATE TABLE sysParam (
    prmName nvarchar(30) NOT NULL PRIMARY KEY,
    prmValue nvarchar(100) NULL
);
