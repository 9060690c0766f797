-- The account database dye_rl, in PostgreSQL.
create table t_Employee (FID int primary key, FName varchar(50) not null, FName_Spell varchar(50), FDisabled int not null default 0);
create table t_User (FID int primary key, FName varchar(50) not null unique, FPassword varchar(50) not null default '', FEmpID int not null, FAdmin int not null default 0);
create table t_Menu (FOrder int not null, FCommandName varchar(50) not null, FCaption varchar(50) not null);
create table Base_Materiel (FID int primary key, FName varchar(50) not null, FNameSpell varchar(50), FDisabled int not null default 0);
create table Base_Dye (FID int primary key, FName varchar(50) not null, FNameSpell varchar(50), FDisabled int not null default 0);
create table Base_Client (FID int primary key, FShortName varchar(50) not null, FNameSpell varchar(50), FDisabled int not null default 0);
create table Base_Provider (FID int primary key, FShortName varchar(50) not null, FNameSpell varchar(50), FDisabled int not null default 0);
create table Base_Storage (FID int primary key, FName varchar(50) not null);
create table Dye_Stock (FMaterielID int not null references Base_Dye, FStorageID int not null references Base_Storage,
  FInitNumber numeric(18,4) not null default 0, FInitMoney numeric(18,2) not null default 0,
  FNumber numeric(18,4) not null default 0, FMoney numeric(18,2) not null default 0, primary key (FMaterielID, FStorageID));
create table Dye_PointStock (FDate timestamp not null, FMaterielID int not null, FStorageID int not null,
  FNumber numeric(18,4) not null, FMoney numeric(18,2) not null);
create table Bill_DyeCheck_Base (FBillID int primary key, FBillNo varchar(50) not null,
  FDate date not null default current_date, FStorageID int not null, FMakeDate date not null default current_date, FCheck1 int not null default 0,
  FPeriod char(6) not null default '000000', FLossBillID int not null default 0);
create table Bill_DyeCheck_Detail (FBillID int not null, FOrder int not null, FMaterielID int not null default 0, FPrice numeric(18,4) not null default 0,
  FMarginNumber numeric(18,4) not null default 0, FMarginMoney numeric(18,2) not null default 0);
create table Bill_DyeLoss_Base (FBillID int primary key, FBillNo varchar(50) not null, FBillType varchar(20) not null,
  FDate date not null default current_date, FStorageID int not null, FMaker varchar(50), FMakeDate date not null default current_date,
  FDisabled int not null default 0, FCheck1 int not null default 0, FChecker1 varchar(50), FCheckDate1 date, FRemark varchar(255),
  FPeriod char(6) not null default '000000', FCheckBillID int not null default 0);
create table Bill_DyeLoss_Detail (FBillID int not null, FOrder int not null, FMaterielID int not null references Base_Dye,
  FNumber numeric(18,4) not null default 0, FPrice numeric(18,4) not null default 0, FMoney numeric(18,2) not null default 0);

insert into t_Employee (FID, FName, FName_Spell) values (1, '系统管理员', 'XTGLY');
insert into t_User (FID, FName, FPassword, FEmpID, FAdmin) values (1, 'admin', 'admin', 1, 1);
insert into t_Menu values (1, 'SysInit', '系统初始化'), (2, 'SetMonthEnd', '月结'), (3, 'DyeSavePointStock', '保存染料时点库存');
