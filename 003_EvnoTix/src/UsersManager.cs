/*
 * Tracks which users hold a session on each web app and answers permission checks, all through SQL
 * run by the injected RENROZOData. WebAppAllowedToUse admits a user whose session row already
 * exists, or any user while the app still has free licences, and refreshes that row. DeleteSession
 * prunes stale rows, and GetCurrentUsersListForApp lists the rows that remain. IsSecurityOK and
 * OkToRun grant access only for a Rights value of "a".
 */
using Microsoft.AspNetCore.Http;
using System;
using System.Collections.Generic;
using System.Data;
using DrareRel;
using EvnoTix.Data;
using EvnoTix.Models.VRPDB;

namespace EvnoTix
{
    public class UsersManager
    {
        private RENROZOData _RENROZOData;
        public string UserName { get; set; }

        public UsersManager(RENROZOData renroZoData)
        {
            _RENROZOData = renroZoData;
        }

        public void AddWebAppSession(string appName, HttpContext context)
        {
            // The user code comes from the UserName session key and the id from the ASP.NET Core
            // session. The user name is also kept in UserName before both are forwarded.
            string userName = context.Session.GetString("UserName");
            UserName = userName;
            string sId = context.Session.Id;

            AddWebAppSession(appName, userName, sId);
        }

        public void AddWebAppSession(string appName, string userCode, string sessionID)
        {
        }

        public bool WebAppAllowedToUse (string appName, string userCode, string sessionID, int licensesCount)
        {
            // Inside one transaction the batch resolves AppID from the name, using -1 when none
            // matches. A caller whose app, user and session row already exists is admitted; anyone
            // else is admitted only while the app has fewer rows than @licenses, so 3 licences and
            // 3 other sessions deny. An admitted row is reinserted with getdate(), keeping it
            // clear of the 20-minute purge. A count of 0, which Apps yields when its checks fail,
            // admits no new session.
            var sql = string.Format(@"SET NOCOUNT ON DECLARE @AppName varchar(50) = '{0}', @Appid int = -1, @userCode varchar(5) = '{1}', @sID varchar(100) = '{2}', @licenses int = {3}, @allowed int = 0
SELECT @Appid = [AppID] FROM [dbo].[WebApps] with (nolock) WHERE [AppName] = @AppName
BEGIN TRANSACTION 
SELECT @allowed = 1 FROM [dbo].[WebAppsSessions] WHERE [Appid] = @Appid AND [Usercode] = @userCode AND [sID] = @sID
IF @allowed = 0 BEGIN
 SELECT @allowed = CASE WHEN count(*)>=@licenses THEN 0 ELSE 1 END FROM [dbo].[WebAppsSessions] WHERE [Appid] = @Appid
END
IF @allowed = 1 BEGIN
DELETE FROM [dbo].[WebAppsSessions] where [Appid] = @Appid and [Usercode] = @userCode  and [sID] = @sID  
INSERT INTO [dbo].[WebAppsSessions] ([Appid] ,[Usercode] ,[sID] ,[lastupdate])
SELECT @Appid [Appid], @userCode [Usercode], @sID [sID], getdate() [lastupdate] WHERE NOT EXISTS (SELECT 1 FROM [dbo].[WebAppsSessions] where [Appid] = @Appid and [Usercode] = @userCode  and [sID] = @sID)
END
COMMIT TRANSACTION 
SELECT @allowed Allowed"
            , appName.DoubleApostrophe(), userCode.DoubleApostrophe(), sessionID.DoubleApostrophe(), licensesCount);

            var d = _RENROZOData.SQLWithResults(sql, false);
            // A missing or empty result is raised as an exception rather than read as a denial.
            if (d == null || d.Rows.Count == 0)
                throw new System.Exception("Can not add user to application. " + Common.SQLRes);

            return Convert.ToBoolean(d.Rows[0]["Allowed"]);
        }

        internal bool DeleteSession(int appId, string sessionId)
        {
            // Besides the given session's row for this app, this removes every row in any app that
            // has been idle for more than 20 minutes. The method returns true without checking the
            // result.
            _RENROZOData.SQLImmediate($@"SET NOCOUNT ON DELETE FROM[dbo].[WebAppsSessions] WHERE(DATEDIFF(MINUTE, [lastupdate], getdate()) > 20) OR([Appid] = {appId} AND [sID] = '{sessionId.DoubleApostrophe()}')", false);
            return true;
        }

        internal bool DeleteSession(string sessionId)
        {
            // Runs the same stale-row purge, but removes the given session id from every app.
            _RENROZOData.SQLImmediate($@"SET NOCOUNT ON DELETE FROM[dbo].[WebAppsSessions] WHERE(DATEDIFF(MINUTE, [lastupdate], getdate()) > 20) OR([sID] = '{sessionId.DoubleApostrophe()}')", false);
            return true;
        }

        internal List<AppUser> GetCurrentUsersListForApp(int id)
        {
            // The LEFT JOIN keeps session rows whose app is missing from WebApps, and their
            // AppName comes back empty. Rows come oldest activity first.
            var dt = _RENROZOData.SQLWithResults(String.Format(@"SET NOCOUNT ON DECLARE @AppId int = {0}
SELECT  ws.Appid, wa.[AppName], ws.Usercode, ws.[sID] sessionId, ws.lastupdate LastActivity,  DATEDIFF(MINUTE, ws.[lastupdate], getdate()) InactivityMinutes
FROM [dbo].[WebAppsSessions] ws with (nolock) LEFT JOIN [dbo].[WebApps] wa  with (nolock) ON (wa.AppId = ws.Appid)
WHERE ws.[Appid] = @AppId ORDER BY ws.[lastupdate] ", id), false);

            List<AppUser> users = new List<AppUser>();

            // A null result gives an empty list rather than an exception.
            if (dt == null)
                return users;
            AppUser a;

            foreach(DataRow r in dt.Rows)
            {
                // Lookups such as "UserCode" and "SessionId" match the differently cased SQL
                // aliases because DataRow column lookup falls back to case-insensitive matching.
                a = new AppUser()
                {
                    AppID = id,
                    AppName = r["AppName"].ToString(),
                    UserCode = r["UserCode"].ToString(),
                    SessionId = r["SessionId"].ToString(),
                    InactivityMinutes = Convert.ToInt32(r["InactivityMinutes"].ToString()),
                    LastActivity = r["LastActivity"].ToString()
                };
                users.Add(a);
            }

            return users;
        }

        public bool WebAppAllowedToUse(string appName, int licensesCount, HttpContext context)
        {
            // Uses the same session lookup as AddWebAppSession but does not set UserName.
            string userName = context.Session.GetString("UserName");
            string sId = context.Session.Id;

            return WebAppAllowedToUse(appName, userName, sId, licensesCount);
        }

        public bool IsSecurityOK(string module, string userCode)
        {
            // Apostrophes in the module and user code become backticks before they go into the N''
            // literals. SecurityClear's @Rights output is then read back as a one-row result.
            var sql = string.Format(@"DECLARE @return_value int,
@Description varchar(100),
@Rights varchar(1)
EXEC @return_value = [dbo].[SecurityClear]
@Module = N'{0}',
@UserCode = N'{1}',
@Description = @Description OUTPUT,
@Rights = @Rights OUTPUT
SELECT @Description as N'@Description',
@Rights as N'@Rights' ", module.ReplaceApostrophe(), userCode.ReplaceApostrophe());
            var d = _RENROZOData.SQLWithResults(sql, false);
            // A null or empty result counts as no access rather than an error.
            if (d == null || d.Rows.Count==0)
                return false;

            return d.Rows[0]["@Rights"].ToString().ToLower() == "a";
        }

        public bool OkToRun(string userCode, int queryId)
        {
            // A user whose employee type is blank is looked up under their own code. An unknown
            // user leaves @employeeType NULL, which matches no row and yields false. Rows for
            // queryId and -99999 are sorted descending, so for queryId 42 a row for 42 with Rights
            // "n" wins over a -99999 row with "a".
            string sql = string.Format(@" Declare @employeeType varchar(5), @UC as varchar(5)='{0}'
SELECT @employeeType = employeetype from rpusers (nolock) where usercode=@UC
if @employeetype='' set @employeetype=@uc
select Rights from QuerySecurity (nolock) where usercode=@employeeType and queryid in(-99999,{1}) order by queryid desc ", userCode.ReplaceApostrophe(), queryId);
            var d = _RENROZOData.SQLWithResults(sql, false);
            // Only the first row after the descending sort decides the result.
            if (d.Rows.Count == 0)
                return false;
            return d.Rows[0]["Rights"].ToString().ToLower() == "a";
        }


    }
}
