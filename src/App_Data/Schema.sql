-- 傳票審核 (UI.AdminVerify.Web) 資料表
Create Table actMain (
    acmYear int Not Null, acmNo int Not Null, acmMonth int, acmDay int,
    acmWordNum varchar(20), acmTopWordNum varchar(20), acmSourWordNum varchar(20), acmKidNum varchar(10),
    acmMemo nvarchar(200), acmPayName nvarchar(100), acmWorkUnitNo varchar(10), acmBgtUnitNo varchar(10),
    acmWorkUserNo varchar(10), acmEmpNo varchar(10), acmProdVisaKind char(1),
    acmUnitPassFlag char(1), acmUnitPassUser nvarchar(50), acmUnitPassDate datetime, acmUnitPassMemo nvarchar(200),
    acmPassFlag char(1), acmPassUser nvarchar(50), acmPassDate datetime, acmPassMemo nvarchar(200),
    acmFinalFlag char(1), acmFinalDate datetime, acmFinalKind varchar(2),
    Primary Key (acmYear, acmNo));

Create Table actVisa (
    acmYear int Not Null, acmNo int Not Null, acvNo int Not Null, acvMemo nvarchar(200),
    acvPlanCode varchar(20), acvOutlayCode varchar(20), acvOutlayYear int, acvMoney money,
    acvAccKind varchar(10), acvBgtSourceCode varchar(10), acvPrePayFlag char(1),
    Primary Key (acmYear, acmNo, acvNo));

Create Table actMainProd (
    acmYear int Not Null, acmNo int Not Null, acmNo1 int Not Null Default 0,
    acmProdAssFlag char(1), acmProdAssUser nvarchar(50), acmProdAssDate datetime, acmProdAssMemo nvarchar(200),
    Primary Key (acmYear, acmNo, acmNo1));

Create Table actPay (
    acmYear int Not Null, acmNo int Not Null, acmNo1 int Not Null Default 0, acpPayYear int Not Null, acpPayNo int Not Null,
    acpPayMonth int, acpPayDay int, acpMemo nvarchar(200), acpPayName nvarchar(100),
    acpPassFlag char(1), acpPassUser nvarchar(50), acpPassDate datetime, acpPassMemo nvarchar(200),
    acpProdVisaKind char(1), acpFKDetailNo varchar(20),
    Primary Key (acmYear, acmNo, acpPayYear, acpPayNo));

Create Table actPayVisa (
    acmYear int Not Null, acmNo int Not Null, acmNoPrv int, acvNo int Not Null,
    acmNo1 int Not Null Default 0, acvNo1 int Not Null Default 0, acmNo2 int Not Null Default 0, acvNo2 int Not Null Default 0,
    acpPayYear int Not Null, acpPayNo int Not Null, acvSubNo int Not Null,
    acvMemo nvarchar(200), acvPlanCode varchar(20), acvOutlayCode varchar(20), acvOutlayYear int, acvMoney money,
    acvAccKind varchar(10), acvBgtSourceCode varchar(10), acvPrePayFlag char(1),
    Primary Key (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo));

Create Table actPay1 (
    acmYear int Not Null, acmNo int Not Null, acpPayYear int Not Null, acpPayNo int Not Null, acpPayNo1 int Not Null,
    acpPayMonth int, acpPayDay int, acpMemo nvarchar(200), acpPassFlag char(1),
    Primary Key (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1));

Create Table actPayVisa1 (
    acmYear int Not Null, acmNo int Not Null, acmNoPrv int, acvNo int Not Null,
    acmNo1 int Not Null Default 0, acvNo1 int Not Null Default 0, acmNo2 int Not Null Default 0, acvNo2 int Not Null Default 0,
    acpPayYear int Not Null, acpPayNo int Not Null, acpPayNoPrv int, acvSubNo int Not Null, acpPayNo1 int Not Null, acvSubNo1 int Not Null,
    acvMemo nvarchar(200), acvPlanCode varchar(20), acvOutlayCode varchar(20), acvOutlayYear int, acvMoney money,
    acvAccKind varchar(10), acvBgtSourceCode varchar(10), acvPrePayFlag char(1),
    Primary Key (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1));

Create Table cashDtl1 (
    acmYear int Not Null, acmNo int Not Null, acvNo int Not Null, acmNo1 int Not Null, acvNo1 int Not Null,
    acmNo2 int Not Null, acvNo2 int Not Null, acpPayYear int Not Null, acpPayNo int Not Null, acvSubNo int Not Null);

Create Table accVisaData (
    accExchYear int Not Null, accExchNo int Not Null, acmYear int Not Null, acmNo int Not Null, acvNo int Not Null,
    acpPayYear int Not Null, acpPayNo int Not Null, acvSubNo int Not Null,
    acvPlanCode varchar(20), acvOutlayCode varchar(20), acvMoney money);

Create Table codDepartName (dptCode varchar(10) Not Null Primary Key, dptName nvarchar(50));
Create Table codPlanCode (codCodeVer int Not Null, plnPlanCode varchar(20) Not Null, plnPlanName nvarchar(100), plnDepCode varchar(10),
    Primary Key (codCodeVer, plnPlanCode));
Create Table codOutlayCode (codCodeVer int Not Null, oulOutlayCode varchar(20) Not Null, oulOutlayName nvarchar(100), oulPlanCode varchar(20),
    Primary Key (codCodeVer, oulOutlayCode));
Create Table codAccKind (accKind varchar(10) Not Null Primary Key, accName nvarchar(50));
Create Table codBgtSource (bgsFundYear int Not Null, bgsCode varchar(10) Not Null, bgsName nvarchar(50), Primary Key (bgsFundYear, bgsCode));
Create Table codStaff (stfNo varchar(10) Not Null Primary Key, stfName nvarchar(50), stfDepCode varchar(10));
