using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using DrareRel;

namespace EvnoTix
{
    public class WebAppsParams
    {
        string _timeCreated = "";
        private Dictionary<string, Dictionary<string, string[]>> _appsParams = new Dictionary<string, Dictionary<string, string[]>>();

        public WebAppsParams()
        {
            _timeCreated = DateTime.Now.ToString();
            SetDefaultParams();
            LoadWebAppsParams();
        }

        public Dictionary<string, string[]> GetWebAppParams(string webAppName, string style = "Default")
        {
            string appName = webAppName.Replace(" ", "") + style;

            return _appsParams[appName];
        }

        private void LoadWebAppsParams()
        {
            string sql = @"SELECT a.AppId, a.AppName, p.Style, p.SetupName, p.Value1, p.Value2, p.Value3, p.Value4 FROM 
WebApps a  with (nolock) inner join WebAppsParms p  with (nolock) on (p.AppID = a.AppID) WHERE a.IsVisible = 1
UNION 
SELECT GlobalParams.[AppID], GlobalParams.[AppName], ISNULL(p.Style,GlobalParams.Style) Style, ISNULL(p.SetupName,GlobalParams.SetupName) SetupName,  ISNULL(p.Value1,GlobalParams.Value1) Value1,  ISNULL(p.Value2,GlobalParams.Value2) Value2,  ISNULL(p.Value3,GlobalParams.Value3) Value3,  ISNULL(p.Value4,GlobalParams.Value4) Value4
FROM
(
	SELECT a.[AppID], a.[AppName], gp.Style, gp.SetupName, gp.Value1, gp.Value2, gp.Value3, gp.Value4
	FROM [dbo].[WebApps] a  with (nolock), WebAppsParms gp  with (nolock)
	WHERE gp.[AppID]= 0
) GlobalParams LEFT JOIN  WebAppsParms p  with (nolock) ON (p.AppID = GlobalParams.AppID AND p.SetupName =  GlobalParams.SetupName AND p.Style = GlobalParams.Style) WHERE p.AppId is NULL ";

            var dataTable = Common.SQLWithResults(sql);
            if (dataTable == null || dataTable.Rows.Count == 0)
                throw new Exception("Can not receive WebApps params.");

            var appsNames = dataTable.Select().Select(r => r["AppName"].ToString().Replace(" ", "") + r["Style"]).Distinct();
            foreach(var appName in appsNames)
            {
                _appsParams.Add(appName, new Dictionary<string, string[]>());
            }

            foreach (DataRow row in dataTable.Rows)
            {
                var fullAppName = row["AppName"].ToString().Replace(" ", "") + row["Style"];
                _appsParams[fullAppName].Add(
                    row["SetupName"].ToString(), 
                    new string[] {
                        (row["Value2"].ToString().ToLower() != "case-sensitive")? row["Value1"].ToString().ToLower(): row["Value1"].ToString(),
                        row["Value2"].ToString().ToLower(),
                        row["Value3"].ToString().ToLower(),
                        row["Value4"].ToString().ToLower()
                    });

            }
        }

        private void SetDefaultParams(  )
        {
            var dataTable = Common.SQLWithResults("select AppID, AppName from WebApps  with (nolock) Where isVisible = 1;");

            if (dataTable == null || dataTable.Rows.Count == 0)
                throw new Exception("Can not find applications.");

            string sql = @"
IF NOT EXISTS (SELECT * FROM [vrptempDB].dbo.sysobjects o where o.type = 'U' and o.name = 'xfrWebSuite')
CREATE TABLE [vrptempDB].[dbo].[xfrWebSuite](
	[FromStore] [varchar](5) NULL,
	[ToStore] [varchar](5) NULL,
	[UPC] [varchar](30) NULL,
	[Quantity] [int] NULL,
	[ivproduct] [varchar](20) NULL,
	[size] [varchar](20) NULL,
	[color] [varchar](20) NULL,
	[wil] [varchar](20) NULL,
	[Description] [varchar](200) NULL,
	[SerialNo] [varchar](25) NULL,
	[SalePrice] [decimal](16, 2) NULL,
	[ivLocation] [varchar](100) NULL,
	[LastUpdate] [datetime] NULL
) ON [PRIMARY]

IF NOT EXISTS (SELECT * FROM dbo.sysobjects o where o.type = 'U' and o.name = 'ReceiveAgainstPO')
BEGIN
CREATE TABLE [dbo].[ReceiveAgainstPO](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[UserCode] [varchar](5) NOT NULL,
	[PoNo] [varchar](20) NOT NULL,
	[StoreID] [varchar](5) NOT NULL,
	[UPC] [varchar](20) NOT NULL,
	[Qty] [int] NOT NULL,
	[LastUpdate] [datetime] NOT NULL
) ON [PRIMARY]

ALTER TABLE [dbo].[ReceiveAgainstPO] ADD  CONSTRAINT [DF_ReceiveAgainstPO_Qty]  DEFAULT ((0)) FOR [Qty]

ALTER TABLE [dbo].[ReceiveAgainstPO] ADD  CONSTRAINT [DF_ReceiveAgainstPO_LastUpdate]  DEFAULT (getdate()) FOR [LastUpdate]

CREATE UNIQUE CLUSTERED INDEX [ReceiveAgainstPOInd] ON [dbo].[ReceiveAgainstPO]
(
	[PoNo] ASC,
	[StoreID] ASC,
	[UserCode] ASC,
	[UPC] ASC
)WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]
END

IF NOT EXISTS (SELECT * FROM dbo.sysobjects o where o.type = 'U' and o.name = 'ReturnToVendor')
BEGIN
CREATE TABLE [dbo].[ReturnToVendor](
	[ID] [int] IDENTITY(1,1) NOT NULL,
	[UserCode] [varchar](5) NOT NULL,
	[StoreID] [varchar](5) NOT NULL,
	[UPC] [varchar](20) NOT NULL,
	[Qty] [int] NOT NULL,
	[LastUpdate] [datetime] NOT NULL,
 CONSTRAINT [PK_ReturnToVendor] PRIMARY KEY CLUSTERED 
(
	[ID] ASC
)WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]
) ON [PRIMARY]

ALTER TABLE [dbo].[ReturnToVendor] ADD  CONSTRAINT [DF_ReturnToVendor_Qty]  DEFAULT ((0)) FOR [Qty]

ALTER TABLE [dbo].[ReturnToVendor] ADD  CONSTRAINT [DF_ReturnToVendor_Lastupdate]  DEFAULT (getdate()) FOR [LastUpdate]

CREATE UNIQUE NONCLUSTERED INDEX [ReturnToVendorIdx] ON [dbo].[ReturnToVendor]
(
	[UserCode] ASC,
	[StoreID] ASC,
	[UPC] ASC
)WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]
END

IF NOT EXISTS (SELECT * FROM sys.all_objects o where o.type = 'U' and o.name like 'WebAppsParms')
CREATE TABLE [dbo].[WebAppsParms](
	[AppID] [int] NULL,
	[Style] [varchar](50) NULL,
	[SetupName] [varchar](50) NULL,
	[Value1] [varchar](max) NULL,
	[Value2] [varchar](max) NULL,
	[Value3] [varchar](max) NULL,
	[Value4] [varchar](max) NULL
) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]

-- Global Params
if NOT EXISTS (SELECT 1 FROM webappsparms  with (nolock) WHERE [AppID] = 0 AND Style='Default' AND SetupName = 'ShowGridLines')
insert into webappsparms values(0, 'Default','ShowGridLines','vh','','','Description: V - vertical, H - horizontal');

if NOT EXISTS (SELECT 1 FROM webappsparms  with (nolock) WHERE [AppID] = 0 AND Style='Default' AND SetupName = 'EXECrpEnteredSKUCounter')
insert into webappsparms values(0, 'Default','EXECrpEnteredSKUCounter','100','','','Description: how many times we check if Status = 1  (of request) before proceed');
";

            foreach (DataRow appRow in dataTable.Rows)
            {
                string appId = appRow["AppID"].ToString();

                string appName = appRow["AppName"].ToString();
                if (appRow["AppName"].ToString() == "Query Product")
                {
                    // all Default params should be added here:
                    sql += $@"
-- all Default params should be added here:
if NOT EXISTS (SELECT 1 FROM webappsparms  with (nolock) WHERE [AppID] = {appId} AND Style='Default' AND SetupName = 'Stores')
insert into webappsparms values({appId}, 'Default','Stores','','','','');

if NOT EXISTS (SELECT 1 FROM webappsparms  with (nolock) WHERE [AppID] = {appId} AND Style='Default' AND SetupName = 'TrimEmptyWil')
insert into webappsparms values({appId}, 'Default','TrimEmptyWil',0,'','','');

if NOT EXISTS (SELECT 1 FROM webappsparms  with (nolock) WHERE [AppID] = {appId} AND Style='Default' AND SetupName = 'Trim0OnHand')
insert into webappsparms values({appId}, 'Default','Trim0OnHand',1,'','','');

if NOT EXISTS (SELECT 1 FROM webappsparms  with (nolock) WHERE [AppID] = {appId} AND Style='Default' AND SetupName = '0isBlank')
insert into webappsparms values({appId}, 'Default','0isBlank',1,'','','');

if NOT EXISTS (SELECT 1 FROM webappsparms  with (nolock) WHERE [AppID] = {appId} AND Style='Default' AND SetupName = 'Non0isBold')
insert into webappsparms values({appId}, 'Default','Non0isBold',1,'','','');

if NOT EXISTS (SELECT 1 FROM webappsparms  with (nolock) WHERE [AppID] = {appId} AND Style='Default' AND SetupName = 'DisplayNegative')
insert into webappsparms values({appId}, 'Default','DisplayNegative',1,'','','');

if NOT EXISTS (SELECT 1 FROM webappsparms  with (nolock) WHERE [AppID] = {appId} AND Style='Default' AND SetupName = 'ShowVendor')
insert into webappsparms values({appId}, 'Default','ShowVendor',1,'','','');

if NOT EXISTS (SELECT 1 FROM webappsparms  with (nolock) WHERE [AppID] = {appId} AND Style='Default' AND SetupName = 'ShowTotal')
insert into webappsparms values({appId}, 'Default','ShowTotal',0,'','','');

if NOT EXISTS (SELECT 1 FROM webappsparms  with (nolock) WHERE [AppID] = {appId} AND Style='Default' AND SetupName = 'AllowChangeSalePrice')
insert into webappsparms values({appId}, 'Default','AllowChangeSalePrice',0,'','','');

if NOT EXISTS (SELECT 1 FROM WebAppsParms  with (nolock) WHERE [AppID] = {appId} AND Style='Default' AND SetupName = 'LowerGrid')
insert into WebAppsParms values({appId}, 'Default','LowerGrid','rpiv_ivLocation','','','');
";
                }
                else if (appRow["AppName"].ToString() == "POS") {
                    // all Default params should be added here:
                    sql += $@"
if NOT EXISTS (SELECT 1 FROM webappsparms  with (nolock) WHERE [AppID] = {appId} AND Style='Default' AND SetupName = 'ShowFields')
insert into webappsparms values({appId}, 'Default','ShowFields','UPCSWVM','','','Description: U - UPC, P - Product, C - Color, S - Size, W - Will, V - Vendor, M - MG');

if NOT EXISTS (SELECT 1 FROM webappsparms  with (nolock) WHERE [AppID] = {appId} AND Style='Default' AND SetupName = 'MonthsForDeviceIdCookie')
insert into webappsparms values({appId}, 'Default','MonthsForDeviceIdCookie','36','','','Description: how many months to DeviceId cookie before it became expired');

if NOT EXISTS (SELECT 1 FROM webappsparms  with (nolock) WHERE [AppID] = {appId} AND Style='Default' AND SetupName = 'SquareRedirectTemplate')
insert into webappsparms values({appId}, 'Default','SquareRedirectTemplate','intent:#Intent;action=com.squareup.pos.action.CHARGE;package=com.squareup;S.browser_fallback_url=https://ip:port/POS/SquareAppResponse;S.com.squareup.pos.WEB_CALLBACK_URI=https://ip:port/POS/SquareAppResponse;S.com.squareup.pos.CLIENT_ID=SquareClientId;S.com.squareup.pos.API_VERSION=v2.0;i.com.squareup.pos.TOTAL_AMOUNT={{0}};S.com.squareup.pos.CURRENCY_CODE=USD;S.com.squareup.pos.TENDER_TYPES={{1}};S.com.squareup.pos.REQUEST_METADATA={{2}};end','case-sensitive','','');

if NOT EXISTS (SELECT 1 FROM webappsparms  with (nolock) WHERE [AppID] = {appId} AND Style='Default' AND SetupName = 'SquareTenderCash')
insert into webappsparms values({appId}, 'Default','SquareTenderCash','com.squareup.pos.TENDER_CASH','case-sensitive','','');

if NOT EXISTS (SELECT 1 FROM webappsparms  with (nolock) WHERE [AppID] = {appId} AND Style='Default' AND SetupName = 'SquareTenderCard')
insert into webappsparms values({appId}, 'Default','SquareTenderCard','com.squareup.pos.TENDER_CARD','case-sensitive','','');

if NOT EXISTS (SELECT 1 FROM webappsparms  with (nolock) WHERE [AppID] = {appId} AND Style='Default' AND SetupName = 'SquareTenderAll')
insert into webappsparms values({appId}, 'Default','SquareTenderAll','com.squareup.pos.TENDER_CARD,com.squareup.pos.TENDER_CARD_ON_FILE,com.squareup.pos.TENDER_CASH,com.squareup.pos.TENDER_OTHER','case-sensitive','','');

if NOT EXISTS (SELECT 1 FROM webappsparms  with (nolock) WHERE [AppID] = {appId} AND Style='Default' AND SetupName = 'SquareClientId')
insert into webappsparms values({appId}, 'Default','SquareClientId','SquareClientId','case-sensitive','','');

if NOT EXISTS (SELECT 1 FROM webappsparms  with (nolock) WHERE [AppID] = {appId} AND Style='Default' AND SetupName = 'SquareCallbackUrl')
insert into webappsparms values({appId}, 'Default','SquareCallbackUrl','https://ip:port/POS/SquareIOSAppResponse','case-sensitive','','');
";
                }
            }
            DrareRel.Common.SQLImmediate(sql);
        }
    }
}
