-- The program's database for PostgreSQL, loaded after stubs/sqlserver.sql: the tables, view,
-- function and triggers the program uses, the framework's metadata, and the first rows.

-- Base data
create table Base_Store(FID int primary key, FCode varchar(20), FName varchar(100), FName_Spell varchar(50));
create table Base_Expense(like Base_Store including all);
create table Base_IncomeType(like Base_Store including all);
create table Base_Comment(like Base_Store including all);
create table Base_Storage(like Base_Store including all, FParentID int);
create table Base_Client(like Base_Store including all, FShortName varchar(50),
  FUnApportionPayMoney numeric(18,2) default 0, FUnApportionGatherMoney numeric(18,2) default 0,
  FInitPayable numeric(18,2) default 0, FLessPayable numeric(18,2) default 0, FInitReceivable numeric(18,2) default 0, FLessReceivable numeric(18,2) default 0,
  FInitBorrow numeric(18,2) default 0, FLessBorrow numeric(18,2) default 0, FInitLend numeric(18,2) default 0, FLessLend numeric(18,2) default 0);
create table Base_Account(FID int primary key, FName varchar(50), FInitMoney numeric(18,2) default 0, FMoney numeric(18,2) default 0);
create table Base_Member(FID int primary key, FName varchar(50), FLessMoney numeric(18,2) default 0);
create table Base_Materiel(like Base_Store including all, FParentID int default 0, FDisabled int default 0, FModel varchar(50), FAreaID int,
  FFabric varchar(50), FRetailPrice numeric(18,2), FTradePrice numeric(18,2), FPrice numeric(18,2), FZXBZ1 boolean, FZXBZ2 boolean, FZXBZ3 boolean);
create table Base_Color(FID int primary key, FCode varchar(20), FName varchar(50));
create table Base_Size(FID int primary key, FCode varchar(20), FName varchar(50), FName2 varchar(50));
create table Product_Color(FID int, FColorID int);
create table Product_Size(FID int, FSizeID int);
create table Product_Detail(FID int, FColorID int, FSizeID int, FBarCode varchar(50), FMaxStockNumber numeric(18,2), FMinStockNumber numeric(18,2), FMemberDiscount boolean);
create table Product_Price(FMaterielID int, FStoreID int, FDate date, FSalePrice numeric(18,2), FBatchPrice numeric(18,2));
create view vieProduct_Detail as select m.FID, m.FCode, m.FName as FMaterielName, m.FAreaID, m.FModel, d.FColorID, d.FSizeID, d.FBarCode
  from Base_Materiel m left join Product_Detail d on d.FID = m.FID;
-- The store's latest sale price, else the product's retail price.
create function dbo.getSalePrice(int, int) returns numeric language sql stable as
  'select coalesce((select FSalePrice from Product_Price where FMaterielID = $1 and FStoreID = $2 order by FDate desc limit 1), (select FRetailPrice from Base_Materiel where FID = $1))';

-- Stock; a current figure moves with a change of its opening one.
create table Materiel_Stock(FStorageID int, FMaterielID int, FColorID int, FSizeID int, FInitNumber numeric(18,2) default 0, FInitMoney numeric(18,2) default 0,
  FStockNumber numeric(18,2) default 0, FStockMoney numeric(18,2) default 0);
create table Materiel_Stock_Check(FStorageID int, FDate date, FMaterielID int, FColorID int, FSizeID int, FStockNumber numeric(18,2));
create function t_StockInit() returns trigger language plpgsql as $$ begin
  new.FStockNumber := coalesce(new.FStockNumber, 0) + coalesce(new.FInitNumber, 0);
  new.FStockMoney := coalesce(new.FStockMoney, 0) + coalesce(new.FInitMoney, 0);
  if tg_op = 'UPDATE' then
    new.FStockNumber := new.FStockNumber - coalesce(old.FInitNumber, 0);
    new.FStockMoney := new.FStockMoney - coalesce(old.FInitMoney, 0);
  end if;
  return new; end $$;
create trigger t_I_Materiel_Stock before insert or update on Materiel_Stock for each row execute function t_StockInit();
create function t_ClientInit() returns trigger language plpgsql as $$ begin
  new.FLessPayable := new.FLessPayable + new.FInitPayable - old.FInitPayable;
  new.FLessReceivable := new.FLessReceivable + new.FInitReceivable - old.FInitReceivable;
  new.FLessBorrow := new.FLessBorrow + new.FInitBorrow - old.FInitBorrow;
  new.FLessLend := new.FLessLend + new.FInitLend - old.FInitLend;
  return new; end $$;
create trigger t_I_SynEditOnClient before update on Base_Client for each row execute function t_ClientInit();
create function t_AccountInit() returns trigger language plpgsql as $$ begin
  new.FMoney := new.FMoney + new.FInitMoney - old.FInitMoney;
  return new; end $$;
create trigger t_I_SynEditOnAccount before update on Base_Account for each row execute function t_AccountInit();

-- Bills: a base table each, and for goods a summary (DetailSum) and a colour and size (Detail) table.
do $$ declare t text; begin
foreach t in array array['StockOrder','StockInput','OtherInput','SaleOrder','SaleOutput','OtherOutput','StoreMove','StorageCheck','StorageCheckInput','StockPay','SaleGather','Loss'] loop
  execute format('create table Bill_%s_Base(FBillID int primary key, FBillNo varchar(40), FBillType varchar(40), FDate date, FStoreID int, FStorageID int,
    FMoney numeric(18,2), FMaker varchar(40), FMakeDate date, FDisabled int default 0, FCheck1 int default 0, FChecker1 varchar(40), FCheckDate1 date,
    FComment varchar(200), FPeriod varchar(6) default ''000000'')', t);
  if t not in ('StockPay', 'SaleGather') then
    execute format('create table Bill_%s_DetailSum(FBillID int, FOrder int, FRowKey varchar(40), FMaterielID int, FNumber numeric(18,2), FPrice numeric(18,2),
      FMoney numeric(18,2), FAccountNumber numeric(18,2), FAccountMoney numeric(18,2), FStockNumber numeric(18,2), FStockMoney numeric(18,2),
      FMarginNumber numeric(18,2), FMarginMoney numeric(18,2))', t);
    execute format('create table Bill_%s_Detail(like Bill_%s_DetailSum, FColorID int, FSizeID int)', t, t);
  end if;
end loop; end $$;
alter table Bill_StockOrder_Base add FProviderID int;
alter table Bill_SaleOrder_Base add FClientID int;
alter table Bill_StockInput_Base add FProviderID int, add FAccountID int, add FPayMoney numeric(18,2), add FCurPayMoney numeric(18,2), add FPayBillID int;
alter table Bill_SaleOutput_Base add FClientID int, add FMemberID int, add FAccountID int, add FGatherMoney numeric(18,2), add FCurGatherMoney numeric(18,2),
  add FGatherType int, add FGatherBillID int, add FDiscountBillID int, add FDiscountRate numeric(18,4), add FDiscountMoney numeric(18,2), add FMemberDiscountRate numeric(18,4);
alter table Bill_SaleOutput_Detail add FBarCode varchar(50), add FFixedPrice numeric(18,2), add FDiscountBillID int, add FDiscountRate numeric(18,4),
  add FDiscountMoney numeric(18,2), add FMemberDiscountRate numeric(18,4);
create table Bill_SaleOutput_Pay(FBillID int, FOrder int, FPayType int, FMoney numeric(18,2));
alter table Bill_StoreMove_Base add FStorageOutID int, add FStorageInID int, add FInStoreID int, add FReceiveDate date, add FCheck3 int default 0;
alter table Bill_StorageCheck_Base add FLossBillID int;
alter table Bill_Loss_Base add FRemark varchar(200), add FCheckBillID int;
alter table Bill_StockPay_Base add FProviderID int, add FAccountID int, add FType int, add FStockBillID int;
create table Bill_StockPay_Detail(FBillID int, FOrder int, FStockInputBillID int, FInputMoney numeric(18,2), FPayMoney numeric(18,2), FLessMoney numeric(18,2), FMoney numeric(18,2));
alter table Bill_SaleGather_Base add FClientID int, add FAccountID int, add FType int, add FSaleBillID int;
create table Bill_SaleGather_Detail(FBillID int, FOrder int, FSaleOutBillID int, FSaleMoney numeric(18,2), FGatherMoney numeric(18,2), FLessMoney numeric(18,2), FMoney numeric(18,2));
create table Bill_Discount_Base(FBillID int primary key, FName varchar(50), FDiscountRate numeric(18,4) default 0, FDiscountMoney numeric(18,2) default 0);
create table Bill_Discount_Detail(FBillID int, FMaterielID int);

-- Periods: '000000' (FYear 0) is the open one.
create table Period(FPeriod varchar(6) primary key, FYear int, FStartDate date, FEndDate date);

-- The framework's metadata: item classes, window templates (t_TemplateItem: items beside the base
-- table's columns; t_TemplateGrid.FColumns: "Field" or "Field=Expression" joined by ";"),
-- custom data sources, menu, users and rights, public settings, the operation log.
create table t_ItemClass(FItemClassID varchar(20) primary key, FName varchar(50), FSQLTableName varchar(50));
create table t_Template(FTemplateID varchar(50) primary key, FBaseTable varchar(50), FKeyField varchar(30), FPrintClass varchar(20));
create table t_TemplateItem(FOrder serial, FTemplateID varchar(50), FName varchar(50), FKind varchar(10), FSource text, FExpression text);
create table t_TemplateGrid(FTemplateID varchar(50), FOrder int, FGridName varchar(50), FUpdateTable varchar(50), FColumns text, FFillMap text, FLoadSQL text, FPrint int default 0);
create table t_CustomData(FName varchar(50) primary key, FSQL text);
create table t_Menu(FOrder int, FCommandName varchar(50), FCaption varchar(50));
create table t_User(FID int primary key, FName varchar(30), FPassword varchar(30), FRealName varchar(30), FStoreID int, FAdmin int default 0);
create table t_UserRight(FUserID int, FRight varchar(100));
create table t_PublicValue(FName varchar(50) primary key, FValue varchar(200));
create table t_OperateLog(FUserID int, FDate timestamp, FText text, FKind int);

insert into t_ItemClass values ('Mat', '商品', 'Base_Materiel'), ('Client', '往来单位', 'Base_Client'), ('02', '仓库', 'Base_Storage'),
  ('Expense', '费用', 'Base_Expense'), ('IncomeType', '收入类别', 'Base_IncomeType'), ('Comment', '摘要', 'Base_Comment'), ('Store', '门店', 'Base_Store');

create temporary view Matrix(T, B) as values ('StockOrder', 'Bill_StockOrder'), ('StockInput', 'Bill_StockInput'), ('OtherInput', 'Bill_OtherInput'),
  ('SaleOrder', 'Bill_SaleOrder'), ('BatchSaleOut', 'Bill_SaleOutput'), ('OtherOutput', 'Bill_OtherOutput'), ('MoveBill', 'Bill_StoreMove'),
  ('MoveInApply', 'Bill_StoreMove'), ('MoveInInform', 'Bill_StoreMove'), ('CheckBill', 'Bill_StorageCheck'), ('CheckInput', 'Bill_StorageCheckInput');
insert into t_Template select T, B || '_Base', 'FBillID' from Matrix
  union all select T, 'Bill_' || T || '_Base', 'FBillID' from (values ('SaleOutput'), ('StockPay'), ('SaleGather')) v(T)
  union all values ('LossBill', 'Bill_Loss_Base', 'FBillID'), ('Screen_MaterielPayInform', null, null), ('Bill_MaterielCheck', null, null),
    ('Bill_MaterielBudget', null, null), ('Bill_MaterielPlan', null, null);
insert into t_Template values ('ProdLabel', null, null, 'Label'), ('ProdLabel1', null, null, 'Label');
insert into t_TemplateGrid(FTemplateID, FOrder, FGridName, FUpdateTable, FColumns, FLoadSQL, FPrint)
  select T, 1, 'DetailSumGrid', B || '_DetailSum', 'FMaterielCode=@DB:Select FCode from Base_Materiel Where FID=[Row.FMaterielID];'
    || 'FMaterielName=@DB:Select FName from Base_Materiel Where FID=[Row.FMaterielID];FMoney=@DB:Select round([Row.FNumber]*[Row.FPrice],2)', null, 0 from Matrix
  union all select T, 2, 'DetailSaveGrid', B || '_Detail', 'FMarginNumber=@DB:Select [Row.FStockNumber]-[Row.FAccountNumber];'
    || 'FMarginMoney=@DB:Select round(([Row.FStockNumber]-[Row.FAccountNumber])*[Row.FPrice],2)', null, 0 from Matrix
  union all select T, 3, 'DynInputGrid', null, null, null, 0 from Matrix
  union all select T, 1, 'PrintGrid', B || '_Detail', 'FMaterielCode=@DB:Select FCode from Base_Materiel Where FID=[Row.FMaterielID];'
    || 'FColorName=@DB:Select FName from Base_Color Where FID=[Row.FColorID]',
    'Select FMaterielID,FColorID,sum(FNumber) as FNumber from ' || B || '_Detail Where FBillID=@p0 Group By FMaterielID,FColorID Order By FMaterielID,FColorID', 1 from Matrix;
-- A count's counted quantity is FStockNumber under both names, and its rows carry the product's price.
update t_TemplateGrid set FColumns = 'FNumber=FStockNumber;' || FColumns
  || case FGridName when 'DetailSaveGrid' then ';FPrice=@DB:Select FPrice from Base_Materiel Where FID=[Row.FMaterielID]' else '' end
  where FTemplateID = 'CheckBill' and FGridName in ('DetailSumGrid', 'DetailSaveGrid');
insert into t_TemplateItem(FTemplateID, FName, FExpression) select T, 'FMoney', 'DetailSumGrid.FMoney' from Matrix
  union all select T, 'FStorageID', 'FStorageOutID' from Matrix where B = 'Bill_StoreMove';

insert into t_TemplateGrid(FTemplateID, FOrder, FGridName, FUpdateTable, FColumns) values
  ('SaleOutput', 1, 'Bill_SaleOutput_Detail', 'Bill_SaleOutput_Detail', 'FMaterielCode=@DB:Select FCode from Base_Materiel Where FID=[Row.FMaterielID];'
    || 'FMaterielName=@DB:Select FName from Base_Materiel Where FID=[Row.FMaterielID];FColorName=@DB:Select FName from Base_Color Where FID=[Row.FColorID];'
    || 'FSizeName=@DB:Select FName from Base_Size Where FID=[Row.FSizeID];FMoney=@DB:Select round([Row.FNumber]*[Row.FFixedPrice]'
    || '*coalesce(nullif([Row.FDiscountRate],0),1)*coalesce(nullif([Row.FMemberDiscountRate],0),1)-[Row.FDiscountMoney],2)'),
  ('SaleOutput', 2, 'Bill_SaleOutput_Pay', 'Bill_SaleOutput_Pay', null),
  ('Mat', 3, 'Product_Color', 'Product_Color', 'FColorCode=@DB:Select FCode from Base_Color Where FID=[Row.FColorID];FColorName=@DB:Select FName from Base_Color Where FID=[Row.FColorID]'),
  ('Mat', 4, 'Product_Size', 'Product_Size', 'FSizeCode=@DB:Select FCode from Base_Size Where FID=[Row.FSizeID];FSizeName=@DB:Select FName from Base_Size Where FID=[Row.FSizeID]'),
  ('Mat', 5, 'Product_Detail', 'Product_Detail', 'FColorCode=@DB:Select FCode from Base_Color Where FID=[Row.FColorID];FColorName=@DB:Select FName from Base_Color Where FID=[Row.FColorID];'
    || 'FSizeCode=@DB:Select FCode from Base_Size Where FID=[Row.FSizeID];FSizeName=@DB:Select FName from Base_Size Where FID=[Row.FSizeID];'
    || 'FSizeName2=@DB:Select FName2 from Base_Size Where FID=[Row.FSizeID];'
    || 'FStockNumber=@DB:Select sum(FStockNumber) from Materiel_Stock Where FMaterielID=[Row.FID] And FColorID=[Row.FColorID] And FSizeID=[Row.FSizeID]');
-- An opened product lists the colours and sizes it has not yet.
insert into t_TemplateGrid(FTemplateID, FOrder, FGridName, FColumns, FLoadSQL) values
  ('Mat', 1, 'Base_Color', 'FID;FCode;FName', 'Select FID,FCode,FName from Base_Color Where FID Not In (Select FColorID from Product_Color Where FID=@p0) Order By FCode'),
  ('Mat', 2, 'Base_Size', 'FID;FCode;FName', 'Select FID,FCode,FName from Base_Size Where FID Not In (Select FSizeID from Product_Size Where FID=@p0) Order By FCode');
insert into t_TemplateGrid(FTemplateID, FOrder, FGridName, FUpdateTable, FColumns, FFillMap) values
  ('StockPay', 1, 'Bill_StockPay_Detail', 'Bill_StockPay_Detail', null, 'FBillID=FStockInputBillID;FStockMoney=FInputMoney'),
  ('SaleGather', 1, 'Bill_SaleGather_Detail', 'Bill_SaleGather_Detail', null, 'FBillID=FSaleOutBillID');
insert into t_TemplateGrid(FTemplateID, FOrder, FGridName, FColumns) select FTemplateID, 1, 'Grid1', 'FMaterielName' from t_Template where FTemplateID like '%Materiel%';

insert into t_TemplateItem(FTemplateID, FName, FKind, FSource, FExpression) values
  ('SaleOutput', 'BarCode', null, null, null), ('SaleOutput', 'FProductID', null, null, null), ('SaleOutput', 'BuyNumber', null, null, null),
  ('SaleOutput', 'Discount1', 'Combo', 'Select 0 as FBillID,''不打折'' as FName Union All Select -1,''自定义'' Union All Select FBillID,FName from Bill_Discount_Base', null),
  ('SaleOutput', 'FDiscountBillID', 'Combo', 'Select 0 as FBillID,''不打折'' as FName Union All Select -1,''自定义'' Union All Select FBillID,FName from Bill_Discount_Base', null),
  ('SaleOutput', 'FGatherType', 'Combo', '0:混合;1:现金;2:银行卡;3:储值卡', null), ('SaleOutput', 'SearchBarCode', 'Check', null, null),
  ('SaleOutput', 'ProductCode', null, null, null), ('SaleOutput', 'ProductName', null, null, null), ('SaleOutput', 'ColorName', null, null, null),
  ('SaleOutput', 'SizeName', null, null, null), ('SaleOutput', 'StockNumber', null, null, null),
  ('SaleOutput', 'FMemberLessMoney', null, null, '@DB:Select FLessMoney from Base_Member Where FID=[FMemberID]'),
  ('SaleOutput', 'FMoney', null, null, '@DB:Select round([Bill_SaleOutput_Detail.FMoney]*coalesce(nullif([FDiscountRate],0),1)-[FDiscountMoney],2)'),
  ('StockPay', 'FLessAbleMoney', null, null, null), ('StockPay', 'FTotalMoney', null, null, 'FMoney+FLessAbleMoney'), ('StockPay', 'FType', 'Combo', '1:付款;2:退款', null),
  ('SaleGather', 'FLessAbleMoney', null, null, null), ('SaleGather', 'FTotalMoney', null, null, 'FMoney+FLessAbleMoney'), ('SaleGather', 'FType', 'Combo', '1:收款;2:退款', null),
  ('Mat', 'FParentID', 'Combo', 'Select FID,FName from Base_Materiel', null),
  ('Mat', 'FZXBZ1', 'Check', null, null), ('Mat', 'FZXBZ2', 'Check', null, null), ('Mat', 'FZXBZ3', 'Check', null, null),
  ('ProdLabel', 'FBarCode', 'BarCode', null, null), ('ProdLabel', 'FBarCode', null, null, null),
  ('ProdLabel1', 'FProductCode', null, null, null), ('ProdLabel1', 'FProductName', null, null, null), ('ProdLabel1', 'FColorName', null, null, null),
  ('ProdLabel1', 'FSizeName', null, null, null), ('ProdLabel1', 'FSizeName2', null, null, null), ('ProdLabel1', 'FFabric', null, null, null),
  ('ProdLabel1', 'FBarCode', 'BarCode', null, null), ('ProdLabel1', 'FBarCode', null, null, null),
  ('ProdLabel1', 'FZXBZ1', 'Check', null, null), ('ProdLabel1', 'FZXBZ2', 'Check', null, null), ('ProdLabel1', 'FZXBZ3', 'Check', null, null);
insert into t_TemplateItem(FTemplateID, FName) select FTemplateID, N from t_Template, (values ('FMaterielID'), ('FModel')) n(N) where FTemplateID like '%Materiel%';

insert into t_CustomData values
  ('StockOrderData', 'Select a.FBillNo,b.FMaterielID,b.FNumber,b.FPrice from Bill_StockOrder_Base a inner join Bill_StockOrder_DetailSum b on a.FBillID=b.FBillID'),
  ('SaleOrderData', 'Select a.FBillNo,b.FMaterielID,b.FNumber,b.FPrice from Bill_SaleOrder_Base a inner join Bill_SaleOrder_DetailSum b on a.FBillID=b.FBillID');
insert into t_Menu values (1, 'SysInitialize', '系统初始化'), (2, 'MatInitMgr', '期初数管理'), (3, 'SetPeriod', '期间及参数设置'), (4, 'MonthEnd', '月末结账'),
  (5, 'CreateAccountDB', '新建帐套'), (6, 'cmdSavePointStock', '下发盘点库存'), (7, 'StorePriceMgr', '门店价格管理');

-- First rows: the head store with its storage, the administrator, the open period from this month.
insert into Base_Store values (1, '01', '总店', 'ZD');
insert into Base_Storage values (1, '01', '总仓', 'ZC', 1);
insert into t_User values (1, 'admin', 'admin', '系统管理员', 1, 1);
insert into Period values ('000000', 0, date_trunc('month', current_date), null);
