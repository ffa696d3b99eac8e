-- The example site's data in the DNN stand-in's tables (stubs/DotNetNuke/Schema.sql), applied by start.sh
-- after the schemas; re-runnable. Portal 0 (alias localhost) with the roles Administrators and Registered
-- Users; users host (superuser), admin (Administrators) and user (Registered Users), each with the
-- password of its name, stored as base64(sha256(salt || password)); one tab with one instance of the
-- module, and its package (installed at the site's start); host settings (mail to the local SMTP sink of
-- start.sh, allowed file extensions); the module's three scheduled tasks and how often they run. Only
-- portal 0 has a given id (identities start at 1, and the tests share the database), so no sequence needs
-- setval; the rest is found by name.

INSERT INTO dbo.Portals (PortalID, PortalName, HomeDirectory, DefaultLanguage, Email)
VALUES (0, 'Example', 'Portals/0', 'en-US', 'admin@localhost')
ON CONFLICT DO NOTHING;
INSERT INTO dbo.PortalAlias (PortalID, HTTPAlias) VALUES (0, 'localhost') ON CONFLICT DO NOTHING;
INSERT INTO dbo.PortalLanguages (PortalID, CultureCode) VALUES (0, 'en-US') ON CONFLICT DO NOTHING;
INSERT INTO dbo.Roles (PortalID, RoleName)
VALUES (0, 'Administrators'), (0, 'Registered Users')
ON CONFLICT DO NOTHING;

INSERT INTO dbo.Users (Username, DisplayName, FirstName, LastName, Email, IsSuperUser, PasswordSalt, PasswordHash)
SELECT v.name, v.display, v.display, 'Example', v.name || '@localhost', v.superuser, s.salt,
       encode(sha256(convert_to(s.salt || v.name, 'UTF8')), 'base64')
FROM (VALUES ('host', 'Host', 1), ('admin', 'Administrator', 0), ('user', 'User', 0)) v (name, display, superuser),
     LATERAL (SELECT md5(random()::text || v.name) AS salt) s
ON CONFLICT DO NOTHING;
INSERT INTO dbo.UserPortals (UserId, PortalId)
SELECT UserID, 0 FROM dbo.Users WHERE Username IN ('admin', 'user')
ON CONFLICT DO NOTHING;
INSERT INTO dbo.UserRoles (UserID, RoleID)
SELECT u.UserID, r.RoleID
FROM (VALUES ('admin', 'Administrators'), ('admin', 'Registered Users'), ('user', 'Registered Users')) v (name, role)
JOIN dbo.Users u ON u.Username = v.name JOIN dbo.Roles r ON r.PortalID = 0 AND r.RoleName = v.role
ON CONFLICT DO NOTHING;

INSERT INTO dbo.Tabs (PortalID, TabName, Title)
SELECT 0, 'Documents', 'Documents'
WHERE NOT EXISTS (SELECT 1 FROM dbo.Tabs WHERE PortalID = 0 AND TabName = 'Documents');
-- No version yet: the site's start installs the module (its upgrade steps) and records the manifest's version.
INSERT INTO dbo.DesktopModules (ModuleName, FriendlyName, FolderName, Description, BusinessControllerClass)
VALUES ('Welnovel\DMX', 'DMX', 'Welnovel/DMX', 'Document management',
        'Welnovel.DNN.Modules.DMX.Framework.ModuleController, Welnovel.DNN.Modules.DMX.Core')
ON CONFLICT (ModuleName) DO UPDATE SET FriendlyName = EXCLUDED.FriendlyName, Description = EXCLUDED.Description,
    Version = NULL, BusinessControllerClass = EXCLUDED.BusinessControllerClass
WHERE dbo.DesktopModules.FriendlyName IS NULL;
-- The module's installed package (the language-pack screen asks the pack server for packs of packages by Welnovel).
INSERT INTO dbo.Packages (Name, FriendlyName, PackageType, Owner, Organization)
SELECT 'Welnovel.DMX', 'DMX', 'Module', 'Welnovel', 'Welnovel'
WHERE NOT EXISTS (SELECT 1 FROM dbo.Packages WHERE Name = 'Welnovel.DMX');
INSERT INTO dbo.ModuleDefinitions (DesktopModuleID, FriendlyName)
SELECT DesktopModuleID, 'Welnovel\DMX' FROM dbo.DesktopModules d
WHERE ModuleName = 'Welnovel\DMX' AND NOT EXISTS (SELECT 1 FROM dbo.ModuleDefinitions m WHERE m.DesktopModuleID = d.DesktopModuleID);
-- The module instance and its place on the tab.
WITH tab AS (SELECT TabID FROM dbo.Tabs WHERE PortalID = 0 AND TabName = 'Documents'),
     module AS (
         INSERT INTO dbo.Modules (PortalID, ModuleDefID, ModuleTitle)
         SELECT 0, md.ModuleDefID, 'Documents'
         FROM dbo.ModuleDefinitions md JOIN dbo.DesktopModules d ON d.DesktopModuleID = md.DesktopModuleID
         WHERE d.ModuleName = 'Welnovel\DMX' AND NOT EXISTS (SELECT 1 FROM dbo.TabModules tm JOIN tab ON tab.TabID = tm.TabID)
         RETURNING ModuleID)
INSERT INTO dbo.TabModules (TabID, ModuleID, ModuleTitle)
SELECT tab.TabID, module.ModuleID, 'Documents' FROM tab, module;

-- Setting the administrator role lets the module's schema prepare the portal for it (a trigger).
UPDATE dbo.Portals p SET AdministratorRoleId = a.RoleID, RegisteredRoleId = r.RoleID, AdministratorId = u.UserID, HomeTabId = t.TabID
FROM dbo.Roles a, dbo.Roles r, dbo.Users u, dbo.Tabs t
WHERE p.PortalID = 0 AND a.PortalID = 0 AND a.RoleName = 'Administrators' AND r.PortalID = 0 AND r.RoleName = 'Registered Users'
  AND u.Username = 'admin' AND t.PortalID = 0 AND t.TabName = 'Documents' AND p.AdministratorRoleId IS DISTINCT FROM a.RoleID;

INSERT INTO dbo.HostSettings (SettingName, SettingValue)
VALUES ('SMTPServer', '127.0.0.1:2525'), ('SMTPAuthentication', '0'), ('SMTPUsername', ''), ('SMTPPassword', ''),
       ('SMTPEnableSSL', 'N'),
       ('FileExtensions', 'jpg,jpeg,jpe,gif,bmp,png,tif,tiff,doc,docx,xls,xlsx,ppt,pptx,pdf,txt,rtf,csv,xml,htm,html,css,zip,mp3,mp4,avi,mpg,mpeg,wmv,mov,wav')
ON CONFLICT DO NOTHING;
INSERT INTO dbo.Version (Major, Minor, Build)
SELECT 9, 0, 0 WHERE NOT EXISTS (SELECT 1 FROM dbo.Version);

-- The module's scheduled tasks: notifications every 5 minutes, synchronised folders hourly, maintenance daily.
INSERT INTO dbo.Schedule (TypeFullName, FriendlyName, TimeLapse, TimeLapseMeasurement, Enabled)
SELECT v.type, v.name, v.lapse, v.measurement, 1
FROM (VALUES ('Welnovel.DNN.Modules.DMX.Services.Schedule.ScheduledTask, Welnovel.DNN.Modules.DMX.Core', 'DMX notifications', 5, 'm'),
             ('Welnovel.DNN.Modules.DMX.Services.SyncFolders.SyncFolderTask, Welnovel.DNN.Modules.DMX.Core', 'DMX synchronised folders', 1, 'h'),
             ('Welnovel.DNN.Modules.DMX.Framework.Maintenance, Welnovel.DNN.Modules.DMX.Core', 'DMX maintenance', 1, 'd')) v (type, name, lapse, measurement)
WHERE NOT EXISTS (SELECT 1 FROM dbo.Schedule s WHERE s.TypeFullName = v.type);
