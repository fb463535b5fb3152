/* Security database: tables, the two scalar functions the code calls, and seed data.
   Plain T-SQL for an empty SQL Server database; run it with sqlcmd (batches end at GO).

   Password contract (dbo.fnSec_GetUserPwd):
     tblSecLogins.Pwd holds HASHBYTES('SHA2_256', LOWER(UserName) + N':' + <plain password>)
     (SHA-256 of the UTF-16LE text, as HASHBYTES hashes NVARCHAR).
     dbo.fnSec_GetUserPwd(UserName, Pwd, '', -1)        -> Pwd, the stored hash (remember-me cookie)
     dbo.fnSec_GetUserPwd(@UserName, NULL, @Plain, 1)   -> the hash of @Plain for @UserName, so
       log-in checks  ... WHERE UserName = @u AND Pwd = dbo.fnSec_GetUserPwd(@u, NULL, @p, 1)
       and a new password is set with  SET Pwd = dbo.fnSec_GetUserPwd(@u, NULL, @p, 1)

   Seed: groups Guest (1 = GuestGroupID), Everyone (2 = EveryoneGroupID), Administrators (3);
   login 'admin' (LoginID 1, password 'admin123', status A) in Everyone and Administrators.
   RelativeURL values are site paths without the application path, with a leading slash;
   SecGroupID -1 rows are the resource catalogue ("Default") that UpdateSecDB keeps.
   A web part is granted to a group by a row of tblSecWebPartPermissions (not a resource: no file).
   A JSONDB web part carries its SQL in HandlerURL's PartSQL query value (avoid + % & there). */

CREATE TABLE tblSecLogins (
    LoginID INT IDENTITY(1,1) PRIMARY KEY,
    UserName NVARCHAR(100) NOT NULL UNIQUE,
    DispName NVARCHAR(200) NOT NULL DEFAULT N'',
    Pwd VARBINARY(MAX) NULL,
    Status NVARCHAR(1) NOT NULL DEFAULT N'A',          -- A active, D disabled, E directory (LDAP)
    FailedLogins INT NOT NULL DEFAULT 0,
    MaxFailedLogins INT NULL,                          -- NULL: 50
    EnhSecMobile NVARCHAR(50) NULL,                    -- security type character + mobile number
    SkinName NVARCHAR(50) NULL
);

CREATE TABLE tblSecGroups (
    SecGroupID INT IDENTITY(1,1) PRIMARY KEY,
    SecGroupName NVARCHAR(100) NOT NULL UNIQUE,
    DefaultStartPage NVARCHAR(400) NOT NULL DEFAULT N'',
    DefaultStartPagePriority INT NOT NULL DEFAULT 0
);

CREATE TABLE tblSecGroupPersons (
    SecGroupID INT NOT NULL,
    LoginID INT NOT NULL,
    PRIMARY KEY (SecGroupID, LoginID)
);

CREATE TABLE tblSecGroupPermissions (
    SecGroupID INT NOT NULL,                           -- -1: resource catalogue / default menu settings
    RelativeURL NVARCHAR(400) NOT NULL,
    MenuName NVARCHAR(200) NULL,                       -- 'Top' or 'Top\Item'
    MenuType NVARCHAR(50) NULL,
    TargetFrame NVARCHAR(400) NULL,
    DefaultCss NVARCHAR(100) NULL,
    MouseOverCss NVARCHAR(100) NULL,
    Context NVARCHAR(200) NULL,                        -- '{Mobile}{All}' ...
    DeadLink NVARCHAR(1) NOT NULL DEFAULT N'F',
    PRIMARY KEY (SecGroupID, RelativeURL)
);

CREATE TABLE tblSecModuleAbilities (
    ModuleName NVARCHAR(100) NOT NULL,
    Ability NVARCHAR(100) NOT NULL,
    RelativeURL NVARCHAR(400) NOT NULL
);

CREATE TABLE tblSecGroupAbilityWizard (
    ModuleName NVARCHAR(100) NOT NULL,
    Ability NVARCHAR(100) NOT NULL,
    SecGroupID INT NOT NULL,
    PRIMARY KEY (ModuleName, Ability, SecGroupID)
);

CREATE TABLE tblSecWebParts (
    WebPartID NVARCHAR(200) NOT NULL PRIMARY KEY,      -- e.g. Login.json
    HandlerURL NVARCHAR(MAX) NOT NULL,                 -- path from the application root, with query
    AllowedExternalDomains NVARCHAR(1000) NOT NULL DEFAULT N'',  -- host[:port]|host|* (CORS)
    ReqSecretKey NVARCHAR(200) NOT NULL DEFAULT N'',   -- '' : no key required
    CacheDurationS INT NOT NULL DEFAULT 0,
    CacheOnParams NVARCHAR(400) NOT NULL DEFAULT N'',
    LogType INT NOT NULL DEFAULT 0
);

CREATE TABLE tblSecWebPartPermissions (
    SecGroupID INT NOT NULL,
    WebPartID NVARCHAR(200) NOT NULL,                  -- tblSecWebParts.WebPartID
    PRIMARY KEY (SecGroupID, WebPartID)
);

CREATE TABLE tblSecSessions (
    SessionID NVARCHAR(100) NOT NULL PRIMARY KEY,
    LoginID INT NOT NULL,
    IPAddr NVARCHAR(50) NULL,
    LoginDate DATETIME NOT NULL DEFAULT GETDATE()
);

CREATE TABLE tblSecFailedLogins (
    FailedLoginID INT IDENTITY(1,1) PRIMARY KEY,
    FailDate DATETIME NOT NULL DEFAULT GETDATE(),
    IPAddr NVARCHAR(50) NULL,
    UserName NVARCHAR(100) NULL,
    Password NVARCHAR(200) NULL
);

CREATE TABLE tblSecAccessLog (
    AccessLogID BIGINT IDENTITY(1,1) PRIMARY KEY,
    ReqDate DATETIME NOT NULL DEFAULT GETDATE(),
    SessionID NVARCHAR(100) NULL,
    LoginID INT NULL,
    RequestedURL NVARCHAR(MAX) NULL,
    WebPartID NVARCHAR(200) NULL,
    CanAccess INT NULL,
    Details NVARCHAR(MAX) NULL,
    ProcTimeMS FLOAT NULL,
    RequestorIP VARCHAR(50) NULL,
    UserAgent NVARCHAR(300) NULL,
    ReferrerURL NVARCHAR(300) NULL
);

CREATE TABLE tblSecChangeLog (
    LogID INT IDENTITY(1,1) PRIMARY KEY,
    ChangeDate DATETIME NOT NULL DEFAULT GETDATE(),
    TableName NVARCHAR(100) NULL,
    KeyData NVARCHAR(400) NULL,
    ChangedBy INT NULL,
    ChangeType NVARCHAR(50) NULL,
    Modifications NVARCHAR(MAX) NULL
);

CREATE TABLE tblSecLookup (
    LookupCat NVARCHAR(100) NOT NULL,
    LookupKey NVARCHAR(200) NOT NULL,
    LookupValue NVARCHAR(MAX) NULL,
    PRIMARY KEY (LookupCat, LookupKey)                 -- SetLookupValue's insert fails here, then updates
);

CREATE TABLE tblMainLookup (
    LookupCat NVARCHAR(100) NOT NULL,
    LookupKey NVARCHAR(200) NOT NULL,
    Description NVARCHAR(MAX) NULL,                    -- RSAEnc PubK / PrivK (base64)
    DispOrder INT NOT NULL DEFAULT 0,
    PRIMARY KEY (LookupCat, LookupKey)
);

CREATE TABLE tblMainLogs (
    LogID INT IDENTITY(1,1) PRIMARY KEY,
    LogDate DATETIME NOT NULL DEFAULT GETDATE(),
    LogBy INT NULL,
    LogModuleCategory NVARCHAR(200) NULL,
    Details NVARCHAR(MAX) NULL,
    NotifySeverityLvl INT NULL
);

CREATE TABLE tblCtcPersons (
    PersonID INT IDENTITY(1,1) PRIMARY KEY,
    LoginID INT NULL,
    DefaultRoleID INT NULL
);
GO

CREATE FUNCTION dbo.fnSec_GetUserPwd(@UserName NVARCHAR(100), @Pwd VARBINARY(MAX), @PlainPwd NVARCHAR(200), @Mode INT)
RETURNS VARBINARY(MAX)
AS
BEGIN
    RETURN CASE WHEN @Mode = -1 THEN @Pwd
                ELSE HASHBYTES('SHA2_256', LOWER(@UserName) + N':' + @PlainPwd) END
END
GO

/* The log-in's next URL when the password must change: a password equal to the user name (one
   handed out by an administrator) sends the user to the log-in view's change form, which then
   returns to @RedirectURL. '' when it need not change; NULL for an unknown login. */
CREATE FUNCTION dbo.fnSec_ChkUserPwdNeedsToChange_ChangeURL(@LoginID INT, @AppPath NVARCHAR(400), @RedirectURL NVARCHAR(400))
RETURNS NVARCHAR(400)
AS
BEGIN
    RETURN (SELECT CASE WHEN Pwd = dbo.fnSec_GetUserPwd(UserName, NULL, UserName, 1)
                        THEN @AppPath + N'/Portal/PortalLogin.aspx?ChangePwd=1&ReturnURL=' + REPLACE(ISNULL(@RedirectURL, N''), N'&', N'%26')
                        ELSE N'' END
            FROM tblSecLogins WHERE LoginID = @LoginID)
END
GO

SET IDENTITY_INSERT tblSecGroups ON;
INSERT INTO tblSecGroups (SecGroupID, SecGroupName, DefaultStartPage, DefaultStartPagePriority) VALUES (1, N'Guest', N'', 0);
INSERT INTO tblSecGroups (SecGroupID, SecGroupName, DefaultStartPage, DefaultStartPagePriority) VALUES (2, N'Everyone', N'/index.aspx', 0);
INSERT INTO tblSecGroups (SecGroupID, SecGroupName, DefaultStartPage, DefaultStartPagePriority) VALUES (3, N'Administrators', N'', 0);
SET IDENTITY_INSERT tblSecGroups OFF;

SET IDENTITY_INSERT tblSecLogins ON;
INSERT INTO tblSecLogins (LoginID, UserName, DispName, Pwd, Status, FailedLogins)
    VALUES (1, N'admin', N'Administrator', dbo.fnSec_GetUserPwd(N'admin', NULL, N'admin123', 1), N'A', 0);
SET IDENTITY_INSERT tblSecLogins OFF;

INSERT INTO tblSecGroupPersons (SecGroupID, LoginID) VALUES (2, 1);
INSERT INTO tblSecGroupPersons (SecGroupID, LoginID) VALUES (3, 1);
INSERT INTO tblCtcPersons (LoginID, DefaultRoleID) VALUES (1, NULL);

-- Guest
INSERT INTO tblSecGroupPermissions (SecGroupID, RelativeURL) VALUES (1, N'/index.aspx');
INSERT INTO tblSecGroupPermissions (SecGroupID, RelativeURL) VALUES (1, N'/Portal/PortalLogin.aspx');
-- Everyone
INSERT INTO tblSecGroupPermissions (SecGroupID, RelativeURL) VALUES (2, N'/Portal/PortalLogout.aspx');
-- Administrators
INSERT INTO tblSecGroupPermissions (SecGroupID, RelativeURL) VALUES (3, N'/index.aspx');
INSERT INTO tblSecGroupPermissions (SecGroupID, RelativeURL) VALUES (3, N'/MySession.aspx');
INSERT INTO tblSecGroupPermissions (SecGroupID, RelativeURL) VALUES (3, N'/Portal/PortalLogout.aspx');
INSERT INTO tblSecGroupPermissions (SecGroupID, RelativeURL, MenuName, MenuType, DefaultCss) VALUES (3, N'/Security/SecGrpPermissions.aspx', N'Security', N'Text', N'Security');
INSERT INTO tblSecGroupPermissions (SecGroupID, RelativeURL, MenuName, MenuType) VALUES (3, N'/Security/SecEditUser.aspx', N'Security\New User', N'Text');
INSERT INTO tblSecGroupPermissions (SecGroupID, RelativeURL, MenuName, MenuType) VALUES (3, N'/Security/SecEditGroup.aspx', N'Security\New Group', N'Text');
INSERT INTO tblSecGroupPermissions (SecGroupID, RelativeURL, MenuName, MenuType) VALUES (3, N'/Security/SecEditAbility.aspx', N'Security\New Module Ability', N'Text');
INSERT INTO tblSecGroupPermissions (SecGroupID, RelativeURL) VALUES (3, N'/Security/SecEditResGroup.aspx');
INSERT INTO tblSecGroupPermissions (SecGroupID, RelativeURL) VALUES (3, N'/Security/Pickers/PersonPicker.aspx');
INSERT INTO tblSecGroupPermissions (SecGroupID, RelativeURL) VALUES (3, N'/Security/Pickers/TargetPicker.aspx');
INSERT INTO tblSecGroupPermissions (SecGroupID, RelativeURL) VALUES (3, N'/Security/ControlsExample.aspx');

-- Web parts: the JSON.ashx actions, and a JSONDB sample (two result sets, its own login's row and groups)
INSERT INTO tblSecWebParts (WebPartID, HandlerURL) VALUES (N'Login.json', N'/JSON.ashx?Action=Login');
INSERT INTO tblSecWebParts (WebPartID, HandlerURL) VALUES (N'Login2FA.json', N'/JSON.ashx?Action=Login2FA');
INSERT INTO tblSecWebParts (WebPartID, HandlerURL) VALUES (N'LoginTnC.json', N'/JSON.ashx?Action=LoginTnC');
INSERT INTO tblSecWebParts (WebPartID, HandlerURL) VALUES (N'LoginTnC_X.json', N'/JSON.ashx?Action=LoginTnC_X');
INSERT INTO tblSecWebParts (WebPartID, HandlerURL) VALUES (N'LoginViaRememberMe.json', N'/JSON.ashx?Action=LoginViaRememberMe');
INSERT INTO tblSecWebParts (WebPartID, HandlerURL, AllowedExternalDomains) VALUES (N'LoginInfo.json', N'/JSON.ashx?Action=LoginInfo', N'app.example.test');
INSERT INTO tblSecWebParts (WebPartID, HandlerURL) VALUES (N'Logout.json', N'/JSON.ashx?Action=Logout');
INSERT INTO tblSecWebParts (WebPartID, HandlerURL) VALUES (N'CanAccess.json', N'/JSON.ashx?Action=CanAccess');
INSERT INTO tblSecWebParts (WebPartID, HandlerURL) VALUES (N'GetMenu.json', N'/JSON.ashx?Action=GetMenu');
INSERT INTO tblSecWebParts (WebPartID, HandlerURL) VALUES (N'VerifyPassword.json', N'/JSON.ashx?Action=VerifyPassword');
INSERT INTO tblSecWebParts (WebPartID, HandlerURL) VALUES (N'ChangeMyPassword.json', N'/JSON.ashx?Action=ChangeMyPassword');
INSERT INTO tblSecWebParts (WebPartID, HandlerURL) VALUES (N'MyInfo.json', N'/JSONDB.ashx?PartSQL=SELECT LoginID, UserName, DispName, {{Greeting|nvarchar}} AS Greeting FROM tblSecLogins WHERE LoginID={{@@LoginID}}; SELECT G.SecGroupID, G.SecGroupName FROM tblSecGroups G INNER JOIN tblSecGroupPersons P ON P.SecGroupID=G.SecGroupID WHERE P.LoginID={{@@LoginID}} AND (G.SecGroupID={{GroupID|int|opt_where}}) ORDER BY G.SecGroupName');
INSERT INTO tblSecWebParts (WebPartID, HandlerURL) VALUES (N'MyGroups.json', N'/JSONDB.ashx?PartSQL=SELECT G.SecGroupID, G.SecGroupName FROM tblSecGroups G INNER JOIN tblSecGroupPersons P ON P.SecGroupID=G.SecGroupID WHERE P.LoginID={{@@LoginID}} ORDER BY G.SecGroupName');
INSERT INTO tblSecWebParts (WebPartID, HandlerURL) VALUES (N'SetMyName.json', N'/JSONDB.ashx?PartSQL=UPDATE tblSecLogins SET DispName={{DispName|nvarchar}} WHERE LoginID={{@@LoginID}}; SELECT 1 AS Success, N''Saved'' AS RetMsg');
INSERT INTO tblSecWebParts (WebPartID, HandlerURL) VALUES (N'UserNameFree.json', N'/JSONDB.ashx?PartSQL=SELECT CASE WHEN EXISTS (SELECT LoginID FROM tblSecLogins WHERE UserName={{UserName|nvarchar}}) THEN 10010 ELSE -1 END AS RetVal, N''Checked'' AS RetMsg');
INSERT INTO tblSecWebParts (WebPartID, HandlerURL) VALUES (N'SaveNote.json', N'/JSONDB.ashx?PartSQL=DELETE FROM tblSecLookup WHERE LookupCat=N''Note'' AND LookupKey={{@@Username}}; INSERT INTO tblSecLookup (LookupCat, LookupKey, LookupValue) VALUES (N''Note'', {{@@Username}}, {{Note|nvarchar|encryptbase64}}); SELECT 1 AS Success, N''Saved'' AS RetMsg');

-- Web part grants: Guest gets the log-in actions, Everyone the rest
INSERT INTO tblSecWebPartPermissions (SecGroupID, WebPartID) VALUES
    (1, N'Login.json'), (1, N'Login2FA.json'), (1, N'LoginTnC.json'), (1, N'LoginTnC_X.json'),
    (1, N'LoginViaRememberMe.json'), (1, N'LoginInfo.json'), (1, N'Logout.json'), (1, N'CanAccess.json'),
    (1, N'GetMenu.json'), (2, N'VerifyPassword.json'), (2, N'ChangeMyPassword.json'), (2, N'MyInfo.json'),
    (2, N'MyGroups.json'), (2, N'SetMyName.json'), (2, N'UserNameFree.json'), (2, N'SaveNote.json');

-- Catalogue of the resources above
INSERT INTO tblSecGroupPermissions (SecGroupID, RelativeURL) SELECT DISTINCT -1, RelativeURL FROM tblSecGroupPermissions;
GO

/* Directory group sync (Web.config ExtAuthUserGroupSyncSP), run after each directory log-in as
   EXEC dbo.spSec_ExtAuthGroupSync LoginID, N'domain', N'|DOMAIN\Group|...': adds the login to every
   group named in the list that it is not yet in. Seeded: the group for the directory's Portal Users. */
CREATE PROCEDURE dbo.spSec_ExtAuthGroupSync @LoginID INT, @Domain NVARCHAR(200), @Groups NVARCHAR(MAX)
AS
BEGIN
    INSERT INTO tblSecGroupPersons (SecGroupID, LoginID)
    SELECT G.SecGroupID, @LoginID FROM tblSecGroups G
    WHERE N'|' + @Groups + N'|' LIKE N'%|' + G.SecGroupName + N'|%'
      AND NOT EXISTS (SELECT 1 FROM tblSecGroupPersons P WHERE P.SecGroupID = G.SecGroupID AND P.LoginID = @LoginID)
END
GO

INSERT INTO tblSecGroups (SecGroupName) VALUES (N'CORP\Portal Users');
GO
