-- The database that DrareRel, jalreVio and EvnoTix read and write: tables with the columns the code
-- uses, and the procedures and functions it calls. Tables the code creates itself are left out
-- (MacroHeader, MacroDetails, WebAppsParms, ReceiveAgainstPO, ReturnToVendor, xfrWebSuite).

-- EvnoTix: apps, licence seats, queries and rights
CREATE TABLE WebApps (
	AppID int NOT NULL,
	AppName varchar(50) NOT NULL,
	isVisible bit NOT NULL DEFAULT 1,
	ExpirationDate varchar(200) NULL,
	Licenses varchar(200) NULL
)
GO
CREATE TABLE WebAppsSessions (
	Appid int NOT NULL,
	Usercode varchar(5) NULL,
	sID varchar(100) NOT NULL,
	lastupdate datetime NOT NULL DEFAULT getdate()
)
GO
CREATE TABLE rpqueries (
	QueryID int NOT NULL,
	QueryName varchar(100) NOT NULL,
	Query varchar(max) NOT NULL,
	TempTable varchar(100) NOT NULL DEFAULT '',
	AppendToQry varchar(max) NOT NULL DEFAULT '',
	WebSuite int NOT NULL DEFAULT 0
)
GO
CREATE TABLE QueryScheduler (
	queryid int NOT NULL,
	destinationtype varchar(20) NOT NULL
)
GO
-- usercode holds the user's employeetype, or the user code when that is empty (UsersManager.OkToRun);
-- queryid -99999 stands for every query.
CREATE TABLE QuerySecurity (
	usercode varchar(5) NOT NULL,
	queryid int NOT NULL,
	Rights varchar(1) NOT NULL
)
GO
CREATE TABLE rpusers (
	usercode varchar(5) NOT NULL,
	employeetype varchar(5) NOT NULL DEFAULT ''
)
GO
-- rights is a word ('Allowed'); SecurityClear hands on its first letter.
CREATE TABLE security (
	[function] varchar(50) NOT NULL,
	employee varchar(5) NOT NULL,
	rights varchar(20) NOT NULL,
	description varchar(100) NULL
)
GO

-- settings (SetINI, dbo.getini, GetGlobalSetup)
CREATE TABLE ini (
	ininame varchar(50) NOT NULL,
	inivalue varchar(255) NULL,
	description varchar(255) NULL,
	iniarea varchar(50) NULL,
	inibystore int NOT NULL DEFAULT 0,
	inibyregister int NOT NULL DEFAULT 0,
	iniowner varchar(10) NULL
)
GO
CREATE TABLE inivalues (
	ininame varchar(50) NOT NULL,
	inivalue varchar(255) NULL
)
GO
CREATE TABLE inistore (
	inistore varchar(5) NOT NULL,
	ininame varchar(50) NOT NULL,
	inivalue varchar(255) NULL
)
GO
CREATE TABLE iniregister (
	inistore varchar(5) NOT NULL,
	iniregister varchar(5) NOT NULL,
	ininame varchar(50) NOT NULL,
	inivalue varchar(255) NULL
)
GO
CREATE TABLE globalsetup (
	setupname varchar(50) NOT NULL,
	setupvalue varchar(255) NULL,
	setuparea varchar(50) NULL
)
GO

-- logs (RecordActivity, SendEmail, SQLWithResults/SQLImmediate)
CREATE TABLE activitylog (
	storeid varchar(5) NULL,
	register varchar(5) NULL,
	usercode varchar(20) NULL,
	lastupdate datetime NULL,
	action varchar(30) NULL,
	oldvalue varchar(max) NULL,
	newvalue varchar(max) NULL,
	form varchar(50) NULL,
	lvl int NULL,
	notes varchar(max) NULL,
	serialno bigint NOT NULL
)
GO
CREATE UNIQUE INDEX activitylog_serialno ON activitylog (storeid, serialno)
GO
CREATE TABLE sqlerrors (
	storeid varchar(5) NULL,
	register varchar(5) NULL,
	exename varchar(50) NULL,
	usercode varchar(20) NULL,
	lastupdate datetime NULL,
	query varchar(max) NULL,
	errornumber int NULL,
	errortext varchar(max) NULL
)
GO

-- numbers kept by GetRecNo and GetNextSKU
CREATE TABLE recno (
	storeid varchar(5) NOT NULL,
	register varchar(5) NOT NULL,
	recno bigint NOT NULL
)
GO
CREATE TABLE nextsku (
	sku bigint NOT NULL
)
GO

-- products, costs, images
CREATE TABLE rpiv (
	upc varchar(30) NOT NULL,
	storeid varchar(5) NOT NULL,
	unitcost decimal(12,2) NOT NULL DEFAULT 0,
	saleprice decimal(12,2) NOT NULL DEFAULT 0,
	lastupdate datetime NULL
)
GO
CREATE TABLE averagecost (
	upc varchar(30) NOT NULL,
	averagecost decimal(12,2) NOT NULL DEFAULT 0
)
GO
CREATE TABLE backoffice (
	upc varchar(30) NOT NULL,
	unitcost decimal(12,2) NOT NULL DEFAULT 0,
	rptransaction varchar(2) NOT NULL,
	rptrplastupdate datetime NULL
)
GO
-- no upc column: GetMatchListQuery's left(upc,2) must name the sale line's upc only
CREATE TABLE rpproducts (
	productid varchar(20) NOT NULL,
	allowdiscount int NOT NULL DEFAULT 1
)
GO
-- the columns a promotion list may name (PromotionListsHdr.listcolumn)
CREATE TABLE inventory (
	upc varchar(30) NOT NULL,
	storeid varchar(5) NOT NULL,
	productid varchar(20) NULL,
	vendorid varchar(20) NULL,
	mg varchar(20) NULL,
	sg varchar(20) NULL,
	ssg varchar(20) NULL
)
GO
CREATE TABLE webproducts (
	id int NOT NULL,
	productid varchar(20) NOT NULL
)
GO
CREATE TABLE webimages (
	prdid int NOT NULL,
	imagefile varchar(255) NOT NULL,
	imagetype int NOT NULL DEFAULT 0
)
GO
CREATE TABLE urlimages (
	productid varchar(20) NOT NULL,
	color varchar(20) NOT NULL DEFAULT '',
	seq int NOT NULL DEFAULT 0,
	url varchar(500) NOT NULL
)
GO

-- promotions (jalreVio): defaults are the values the code's Coalesce list gives a NULL
CREATE TABLE promotions (
	ID int IDENTITY(1,1) NOT NULL,
	IsActive int NOT NULL DEFAULT 0,
	Description varchar(100) NOT NULL DEFAULT '',
	PromotionType int NOT NULL DEFAULT 0,
	Priority int NOT NULL DEFAULT 0,
	AskCashier int NOT NULL DEFAULT 0,
	AllowDoubleDip int NOT NULL DEFAULT 0,
	Stores varchar(100) NOT NULL DEFAULT '',
	StartDate datetime NULL,
	EndDate datetime NULL,
	StartTimeOfDay datetime NOT NULL DEFAULT '',
	EndTimeOfDay datetime NOT NULL DEFAULT '',
	Weekdays varchar(50) NOT NULL DEFAULT '',
	CustomerRequired int NOT NULL DEFAULT 0,
	MembersOnly int NOT NULL DEFAULT 0,
	CustTypes varchar(100) NOT NULL DEFAULT '',
	BirthDay int NOT NULL DEFAULT 0,
	BirthMonth int NOT NULL DEFAULT 0,
	ListID int NOT NULL DEFAULT 0,
	ActivateWhenTender int NOT NULL DEFAULT 0,
	Usercode varchar(5) NOT NULL DEFAULT '',
	LastUpdate datetime NULL,
	BogoBuyQty int NOT NULL DEFAULT 0,
	BogoGetQty int NOT NULL DEFAULT 0,
	BogoDiscountType varchar(1) NOT NULL DEFAULT '',
	BogoDiscountFigure decimal(12,2) NOT NULL DEFAULT 0,
	BogoOddQtyDiscountPct decimal(12,2) NOT NULL DEFAULT 0,
	MixAndMatchQty int NOT NULL DEFAULT 0,
	TotalAmountAfterDiscount decimal(12,2) NOT NULL DEFAULT 0,
	IsGrouped int NOT NULL DEFAULT 0,
	BuyQty1 int NOT NULL DEFAULT 0,
	SellForAmount1 decimal(12,2) NOT NULL DEFAULT 0,
	BuyQty2 int NOT NULL DEFAULT 0,
	SellForAmount2 decimal(12,2) NOT NULL DEFAULT 0,
	BuyQty3 int NOT NULL DEFAULT 0,
	SellForAmount3 decimal(12,2) NOT NULL DEFAULT 0,
	BuyQty4 int NOT NULL DEFAULT 0,
	SellForAmount4 decimal(12,2) NOT NULL DEFAULT 0,
	BuyQty5 int NOT NULL DEFAULT 0,
	SellForAmount5 decimal(12,2) NOT NULL DEFAULT 0,
	BuyQty6 int NOT NULL DEFAULT 0,
	SellForAmount6 decimal(12,2) NOT NULL DEFAULT 0,
	MinTotalReceiptAmount decimal(12,2) NOT NULL DEFAULT 0,
	TotalReceiptDiscountType varchar(1) NOT NULL DEFAULT '',
	TotalReceiptDiscountFigure decimal(12,2) NOT NULL DEFAULT 0,
	TripAmount decimal(12,2) NOT NULL DEFAULT 0,
	TripDiscountType varchar(1) NOT NULL DEFAULT '',
	TripFigure decimal(12,2) NOT NULL DEFAULT 0,
	TripListID int NOT NULL DEFAULT 0,
	BracketAmount1 decimal(12,2) NOT NULL DEFAULT 0,
	BracketPCT1 decimal(12,2) NOT NULL DEFAULT 0,
	BracketAmount2 decimal(12,2) NOT NULL DEFAULT 0,
	BracketPCT2 decimal(12,2) NOT NULL DEFAULT 0,
	BracketAmount3 decimal(12,2) NOT NULL DEFAULT 0,
	BracketPCT3 decimal(12,2) NOT NULL DEFAULT 0,
	BracketAmount4 decimal(12,2) NOT NULL DEFAULT 0,
	BracketPCT4 decimal(12,2) NOT NULL DEFAULT 0,
	BracketAmount5 decimal(12,2) NOT NULL DEFAULT 0,
	BracketPCT5 decimal(12,2) NOT NULL DEFAULT 0,
	BracketAmount6 decimal(12,2) NOT NULL DEFAULT 0,
	BracketPCT6 decimal(12,2) NOT NULL DEFAULT 0,
	ItemsInBagListID int NOT NULL DEFAULT 0,
	ItemsInBagDiscount decimal(12,2) NOT NULL DEFAULT 0,
	CustListID int NOT NULL DEFAULT 0,
	ExcludeListID int NOT NULL DEFAULT 0
)
GO
-- blackorwhite 'W' keeps the listed items (or customers), anything else leaves them out
CREATE TABLE PromotionListsHdr (
	id int NOT NULL,
	listname varchar(100) NOT NULL DEFAULT '',
	listcolumn varchar(200) NOT NULL DEFAULT '',
	blackorwhite varchar(1) NOT NULL DEFAULT 'W'
)
GO
-- one row per list entry; a list over several columns holds comma-separated listcolumn and
-- tab-separated groups of comma-separated content
CREATE TABLE PromotionListsView (
	id int NOT NULL,
	listcolumn varchar(200) NOT NULL DEFAULT '',
	content varchar(max) NOT NULL
)
GO
CREATE TABLE promotiondynamic (
	id int NOT NULL,
	kitid varchar(20) NOT NULL,
	upc varchar(30) NOT NULL
)
GO
CREATE TABLE rpcust (
	customerid varchar(20) NOT NULL,
	member varchar(1) NOT NULL DEFAULT 'N',
	birthday datetime NOT NULL DEFAULT '1/1/1900',
	custclass varchar(10) NOT NULL DEFAULT ''
)
GO
-- onsaletype V vendor, G mg, P product, U upc, S sg, B ssg, 1-4 pu1-pu4, E customer;
-- storeid 'zzzzz' is every store; onsalefigure 30001 marks an excluded item
CREATE TABLE onsale (
	OnSaleType varchar(1) NOT NULL,
	OnSaleID varchar(30) NOT NULL,
	OnSaleMethod varchar(20) NOT NULL,
	OnSaleFigure decimal(12,2) NOT NULL DEFAULT 0,
	FromDate datetime NOT NULL,
	ToDate datetime NOT NULL,
	lastModified datetime NULL,
	UserCode varchar(5) NULL,
	StoreID varchar(5) NOT NULL
)
GO
CREATE TABLE injection (
	injectionid int NOT NULL,
	injectionname varchar(100) NOT NULL DEFAULT '',
	query varchar(max) NOT NULL
)
GO

-- the point-of-sale program's working tables
CREATE TABLE vrptempdb.dbo.POSCustomer (
	storeid varchar(5) NOT NULL,
	register varchar(5) NOT NULL,
	customerid varchar(20) NOT NULL
)
GO
-- the sale lines of the current receipts (Common.PosTemp); id stays the first column
CREATE TABLE vrptempdb.dbo.POSTemp (
	id int IDENTITY(1,1) NOT NULL,
	upc varchar(30) NOT NULL,
	productid varchar(20) NOT NULL DEFAULT '',
	quantity int NOT NULL DEFAULT 1,
	saleprice decimal(12,2) NOT NULL DEFAULT 0,
	discount decimal(12,2) NOT NULL DEFAULT 0,
	discounttype varchar(1) NOT NULL DEFAULT '$',
	discountamount decimal(12,2) NOT NULL DEFAULT 0,
	subtotal decimal(12,2) NOT NULL DEFAULT 0,
	autodiscountapplied int NOT NULL DEFAULT 0,
	promotions varchar(200) NOT NULL DEFAULT '',
	coupontype varchar(10) NOT NULL DEFAULT '',
	season varchar(10) NOT NULL DEFAULT '',
	vendorid varchar(20) NOT NULL DEFAULT '',
	mg varchar(20) NOT NULL DEFAULT '',
	sg varchar(20) NOT NULL DEFAULT '',
	ssg varchar(20) NOT NULL DEFAULT '',
	pu1 varchar(20) NOT NULL DEFAULT '',
	pu2 varchar(20) NOT NULL DEFAULT '',
	pu3 varchar(20) NOT NULL DEFAULT '',
	pu4 varchar(20) NOT NULL DEFAULT ''
)
GO

-- next receipt number for a store and register (FindRecNo, GetNextRecNo)
CREATE PROCEDURE dbo.GetRecNo
	@Store varchar(5),
	@Register varchar(5),
	@RecNo bigint OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	SET @RecNo = NULL
	SELECT @RecNo = recno + 1 FROM recno WHERE storeid = @Store AND register = @Register
	IF @RecNo IS NULL
	BEGIN
		SET @RecNo = 1
		INSERT INTO recno (storeid, register, recno) VALUES (@Store, @Register, @RecNo)
	END
	ELSE
		UPDATE recno SET recno = @RecNo WHERE storeid = @Store AND register = @Register
END
GO

-- next SKU (Common.GetNextSKU)
CREATE PROCEDURE dbo.GetNextSKU
	@UserCode varchar(5),
	@SKU bigint OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	SET @SKU = NULL
	SELECT @SKU = sku + 1 FROM nextsku
	IF @SKU IS NULL
	BEGIN
		SET @SKU = 1
		INSERT INTO nextsku (sku) VALUES (@SKU)
	END
	ELSE
		UPDATE nextsku SET sku = @SKU
END
GO

-- a module's description and the user's right to it: the first letter of security.rights for the
-- user's employeetype (the user code when that is empty); 'A' allows, NULL when no row
CREATE PROCEDURE dbo.SecurityClear
	@Module varchar(50),
	@UserCode varchar(5),
	@Description varchar(100) OUTPUT,
	@Rights varchar(1) OUTPUT
AS
BEGIN
	SET NOCOUNT ON
	DECLARE @Employee varchar(5)
	SELECT @Employee = employeetype FROM rpusers WHERE usercode = @UserCode
	IF @Employee = ''
		SET @Employee = @UserCode
	SET @Description = NULL
	SET @Rights = NULL
	SELECT @Description = description, @Rights = left(rights, 1) FROM security WHERE [function] = @Module AND employee = @Employee
END
GO

-- a setting for a store and register, as SetINI keeps it: ini, or inistore when inibystore is 1,
-- or iniregister when inibyregister is 1 too
CREATE FUNCTION dbo.getini (@Name varchar(50), @Store varchar(5), @Register varchar(5))
RETURNS varchar(255)
AS
BEGIN
	DECLARE @Value varchar(255), @ByStore int, @ByRegister int
	SELECT @Value = inivalue, @ByStore = inibystore, @ByRegister = inibyregister FROM ini WHERE ininame = @Name
	IF @ByStore = 1 AND @ByRegister = 1
		SELECT @Value = inivalue FROM iniregister WHERE ininame = @Name AND inistore = @Store AND iniregister = @Register
	ELSE IF @ByStore = 1
		SELECT @Value = inivalue FROM inistore WHERE ininame = @Name AND inistore = @Store
	RETURN @Value
END
GO

-- the next activity serial number of a store
CREATE FUNCTION dbo.gettrpserno (@Store varchar(5))
RETURNS bigint
AS
BEGIN
	DECLARE @SerialNo bigint
	SELECT @SerialNo = max(serialno) FROM activitylog WHERE storeid = @Store
	RETURN isnull(@SerialNo, 0) + 1
END
GO

-- EAN-13 check digit of 12 digits: odd places count once, even places three times
CREATE FUNCTION dbo.Get13thCheckDigit (@Code varchar(12))
RETURNS int
AS
BEGIN
	DECLARE @Sum int
	SET @Sum = cast(substring(@Code, 1, 1) as int) + 3 * cast(substring(@Code, 2, 1) as int)
		+ cast(substring(@Code, 3, 1) as int) + 3 * cast(substring(@Code, 4, 1) as int)
		+ cast(substring(@Code, 5, 1) as int) + 3 * cast(substring(@Code, 6, 1) as int)
		+ cast(substring(@Code, 7, 1) as int) + 3 * cast(substring(@Code, 8, 1) as int)
		+ cast(substring(@Code, 9, 1) as int) + 3 * cast(substring(@Code, 10, 1) as int)
		+ cast(substring(@Code, 11, 1) as int) + 3 * cast(substring(@Code, 12, 1) as int)
	RETURN (10 - @Sum % 10) % 10
END
GO

-- a receipt number on today's date, yyMMdd * 10000 + sequence: one past the store and register's
-- number in recno when that is already today's, else today's first
CREATE FUNCTION dbo.GetRecNoDateBase (@Store varchar(5), @Register varchar(5))
RETURNS bigint
AS
BEGIN
	DECLARE @Base bigint, @Last bigint
	SET @Base = ((datepart(year, getdate()) % 100) * 10000 + datepart(month, getdate()) * 100 + datepart(day, getdate())) * cast(10000 as bigint)
	SELECT @Last = recno FROM recno WHERE storeid = @Store AND register = @Register
	IF @Last >= @Base AND @Last < @Base + 10000
		RETURN @Last + 1
	RETURN @Base + 1
END
GO
