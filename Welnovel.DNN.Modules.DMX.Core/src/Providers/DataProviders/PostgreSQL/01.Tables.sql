-- The module's tables in PostgreSQL (in place of SQL Server). Schema dbo, objectQualifier empty.
-- Identifiers are unquoted, so lower case: the module's inline SQL writes them unquoted in mixed case.
-- Text that is compared or searched is citext (SQL Server compares without case); a SQL Server bit is
-- a smallint 0/1 (the SQL compares flags with 0 and 1, and the SqlHelper stand-in sends Booleans as 1/0).
-- Re-runnable: tables are created when missing, rows added when missing.
CREATE EXTENSION IF NOT EXISTS citext;
CREATE SCHEMA IF NOT EXISTS dbo;

-- Documents, folders (collections) and links. Versions of an entry share LastVersionId (the live row's
-- EntryId). Path is the ';'-separated chain of ids from the root: '0;' || <ancestors> || EntryId || ';'.
CREATE TABLE IF NOT EXISTS dbo.dmx_entries (
    entryid serial PRIMARY KEY,
    portalid int NOT NULL,
    author citext,
    collectionid int NOT NULL DEFAULT 0,
    created timestamp,
    deleted smallint NOT NULL DEFAULT 0,
    entry citext,
    entrytype citext NOT NULL DEFAULT 'File',
    filesize bigint NOT NULL DEFAULT 0,
    hidden smallint NOT NULL DEFAULT 0,
    inheritattributes smallint NOT NULL DEFAULT 1,
    isapproved smallint NOT NULL DEFAULT 1,
    keywords citext,
    lastmodified timestamp,
    lastversionid int,
    lockedby int,
    lockeduntil timestamp,
    lockkey uuid,
    md5hash text,
    originalfilename citext,
    owner int,
    path text,
    permissionsonlybyadmin smallint NOT NULL DEFAULT 0,
    remarks citext,
    state text,
    storageproviderid int,
    thumbnail text,
    title citext,
    version int NOT NULL DEFAULT 1,
    versionstokeep int,
    workflowid text,
    publishfrom timestamp,
    publishto timestamp
);
CREATE INDEX IF NOT EXISTS ix_dmx_entries_collection ON dbo.dmx_entries (portalid, collectionid);
CREATE INDEX IF NOT EXISTS ix_dmx_entries_lastversion ON dbo.dmx_entries (lastversionid, version);
CREATE INDEX IF NOT EXISTS ix_dmx_entries_path ON dbo.dmx_entries (path text_pattern_ops);

CREATE TABLE IF NOT EXISTS dbo.dmx_entriesml (
    entryid int NOT NULL REFERENCES dbo.dmx_entries ON DELETE CASCADE,
    locale citext NOT NULL,
    title citext,
    remarks citext,
    PRIMARY KEY (entryid, locale)
);

CREATE TABLE IF NOT EXISTS dbo.dmx_attributes (
    attributeid serial PRIMARY KEY,
    portalid int,
    addon citext,
    attributename citext,
    collectionid int NOT NULL DEFAULT -1,   -- -1: the whole portal
    controltoload text,
    isprivate smallint NOT NULL DEFAULT 0,
    key citext,
    required smallint NOT NULL DEFAULT 0,
    resourcefile text,
    showinui smallint NOT NULL DEFAULT 1,
    "values" text,
    valuetype text,
    vieworder int
);

CREATE TABLE IF NOT EXISTS dbo.dmx_attributesml (
    attributeid int NOT NULL REFERENCES dbo.dmx_attributes ON DELETE CASCADE,
    locale citext NOT NULL,
    attributename citext,
    PRIMARY KEY (attributeid, locale)
);

-- Entry types an attribute applies to; none means every type.
CREATE TABLE IF NOT EXISTS dbo.dmx_attributeentrytypes (
    attributeid int NOT NULL REFERENCES dbo.dmx_attributes ON DELETE CASCADE,
    entrytype citext NOT NULL,
    PRIMARY KEY (attributeid, entrytype)
);

CREATE TABLE IF NOT EXISTS dbo.dmx_entryattributes (
    attributeid int NOT NULL REFERENCES dbo.dmx_attributes ON DELETE CASCADE,
    entryid int NOT NULL REFERENCES dbo.dmx_entries ON DELETE CASCADE,
    value citext,
    PRIMARY KEY (attributeid, entryid)
);
CREATE INDEX IF NOT EXISTS ix_dmx_entryattributes_entry ON dbo.dmx_entryattributes (entryid);

CREATE TABLE IF NOT EXISTS dbo.dmx_categories (
    categoryid serial PRIMARY KEY,
    portalid int NOT NULL,
    categoryname citext,
    parentid int NOT NULL DEFAULT 0,         -- 0: top level
    vieworder int
);

CREATE TABLE IF NOT EXISTS dbo.dmx_categoriesml (
    categoryid int NOT NULL REFERENCES dbo.dmx_categories ON DELETE CASCADE,
    locale citext NOT NULL,
    categoryname citext,
    PRIMARY KEY (categoryid, locale)
);

CREATE TABLE IF NOT EXISTS dbo.dmx_entrycategories (
    entryid int NOT NULL REFERENCES dbo.dmx_entries ON DELETE CASCADE,
    categoryid int NOT NULL REFERENCES dbo.dmx_categories ON DELETE CASCADE,
    PRIMARY KEY (entryid, categoryid)
);

-- Permission types. Entry permissions (VIEW, EDIT, ADD, APPROVE) belong to a portal; application
-- permissions (WEBDAV, DOCADMIN) have no portal (PortalId NULL: the code asks for portal -1).
CREATE TABLE IF NOT EXISTS dbo.dmx_permissions (
    permissionid serial PRIMARY KEY,
    portalid int,
    addon citext,
    permissionkey citext NOT NULL,
    resourcefile text
);

-- Entry types a permission type applies to (a type covers its sub-types: File covers File.Pdf).
CREATE TABLE IF NOT EXISTS dbo.dmx_permissionentrytypes (
    entrytype citext NOT NULL,
    permissionid int NOT NULL REFERENCES dbo.dmx_permissions ON DELETE CASCADE,
    PRIMARY KEY (entrytype, permissionid)
);

-- Grants. A role row has UserId -10; a user row has RoleId -4. RoleId -1: all users, -3: anonymous.
CREATE TABLE IF NOT EXISTS dbo.dmx_entrypermissions (
    portalid int,
    allowaccess smallint NOT NULL DEFAULT 1,
    entryid int NOT NULL REFERENCES dbo.dmx_entries ON DELETE CASCADE,
    expires timestamp,
    permissionid int NOT NULL REFERENCES dbo.dmx_permissions ON DELETE CASCADE,
    roleid int NOT NULL,
    userid int NOT NULL,
    PRIMARY KEY (entryid, permissionid, roleid, userid)
);

-- Application permissions granted per portal, and who may grant which permission type.
CREATE TABLE IF NOT EXISTS dbo.dmx_applicationpermissions (
    portalid int NOT NULL,
    allowaccess smallint NOT NULL DEFAULT 1,
    expires timestamp,
    permissionid int NOT NULL REFERENCES dbo.dmx_permissions ON DELETE CASCADE,
    roleid int NOT NULL,
    userid int NOT NULL,
    PRIMARY KEY (portalid, permissionid, roleid, userid)
);
CREATE TABLE IF NOT EXISTS dbo.dmx_permissionpermissions (
    portalid int NOT NULL,
    allowaccess smallint NOT NULL DEFAULT 1,
    expires timestamp,
    permissionid int NOT NULL REFERENCES dbo.dmx_permissions ON DELETE CASCADE,
    roleid int NOT NULL,
    userid int NOT NULL,
    PRIMARY KEY (portalid, permissionid, roleid, userid)
);

-- Entry types, commands, views and processors (ExtensionKey), per portal.
CREATE TABLE IF NOT EXISTS dbo.dmx_extensions (
    portalid int NOT NULL,
    accessrights text,
    addon citext,
    controltoload text,
    custom citext,
    downloadurl text,
    editcontrol text,
    entrytypes citext,
    extensionkey citext NOT NULL,
    icon16 text,
    icon32 text,
    isprivate smallint NOT NULL DEFAULT 0,
    mimetype text,
    nodepattern text,
    resourcefile text,
    settingscontrol text,
    viewbydefault smallint NOT NULL DEFAULT 0,
    viewcontrol text,
    PRIMARY KEY (portalid, extensionkey)
);

CREATE TABLE IF NOT EXISTS dbo.dmx_addons (
    addonkey citext PRIMARY KEY,
    availability text,
    controller text,
    description text,
    features int,
    installed timestamp,
    name text
);

CREATE TABLE IF NOT EXISTS dbo.dmx_log (
    logid serial PRIMARY KEY,
    portalid int,
    action citext NOT NULL,
    datime timestamp NOT NULL,
    entryid int,
    userid int
);
CREATE INDEX IF NOT EXISTS ix_dmx_log_entry ON dbo.dmx_log (entryid, action, datime);
CREATE INDEX IF NOT EXISTS ix_dmx_log_portal ON dbo.dmx_log (portalid, datime);

CREATE TABLE IF NOT EXISTS dbo.dmx_logtypes (
    portalid int NOT NULL,
    attachfile smallint NOT NULL DEFAULT 0,
    customsend smallint NOT NULL DEFAULT 0,
    logtypekey citext NOT NULL,
    notifyapprovers text,
    notifyaudit smallint NOT NULL DEFAULT 0,
    notifyeditors text,
    notifyowner text,
    notifyself text,
    notifysubscribers text,
    resourcefile text,
    PRIMARY KEY (portalid, logtypekey)
);

-- Notifications waiting for (Sent NULL) or sent to a user about a log line.
CREATE TABLE IF NOT EXISTS dbo.dmx_notifications (
    portalid int NOT NULL,
    logid int NOT NULL REFERENCES dbo.dmx_log ON DELETE CASCADE,
    sent timestamp,
    template text,
    userid int NOT NULL,
    PRIMARY KEY (logid, userid)
);

CREATE TABLE IF NOT EXISTS dbo.dmx_subscriptions (
    entryid int NOT NULL,
    userid int NOT NULL,
    lastaccess timestamp,
    PRIMARY KEY (entryid, userid)
);

-- Storage (1), search (2) and upload (3) providers; Provider is the type name the code creates.
CREATE TABLE IF NOT EXISTS dbo.dmx_providers (
    providerid serial PRIMARY KEY,
    provider text NOT NULL,
    providername citext NOT NULL,
    providertype int NOT NULL
);

-- Settings per portal (PortalId -1: host-wide), and the module's host settings.
CREATE TABLE IF NOT EXISTS dbo.dmx_settings (
    portalid int NOT NULL,
    settingname citext NOT NULL,
    settingvalue text,
    PRIMARY KEY (portalid, settingname)
);
CREATE TABLE IF NOT EXISTS dbo.dmx_hostsettings (
    settingname citext PRIMARY KEY,
    settingvalue text
);

-- Download links mailed to people: Downloads counts down, the key stops at Expires.
CREATE TABLE IF NOT EXISTS dbo.dmx_directaccesskeys (
    portalid int NOT NULL,
    downloads int NOT NULL,
    email text,
    entryid int NOT NULL REFERENCES dbo.dmx_entries ON DELETE CASCADE,
    expires timestamp NOT NULL,
    key text NOT NULL,
    userid int,
    PRIMARY KEY (portalid, key)
);

CREATE TABLE IF NOT EXISTS dbo.dmx_webdavlogins (
    userid int NOT NULL,
    portalid int NOT NULL,
    ha1 text,
    realm text,
    PRIMARY KEY (userid, portalid)
);

-- One row per hit while a search runs; DMX_SearchResultsClean folds them into one row per entry.
CREATE TABLE IF NOT EXISTS dbo.dmx_searchresults (
    searchid citext NOT NULL,
    entryid int NOT NULL,
    rank double precision NOT NULL DEFAULT 0,
    extract text,
    hits int NOT NULL DEFAULT 1
);
CREATE INDEX IF NOT EXISTS ix_dmx_searchresults ON dbo.dmx_searchresults (searchid, entryid);

-- Blobs of the SQL storage provider (which talks to SQL Server itself and cannot reach PostgreSQL).
CREATE TABLE IF NOT EXISTS dbo.dmx_repository (
    blobid serial PRIMARY KEY,
    portalid int NOT NULL,
    blob bytea
);

-- The module's rows that every portal shares: application permissions and providers. Provider 1 is
-- the file storage provider (StorageProvider.StoreFile falls back to it unless its own id is 1).
INSERT INTO dbo.dmx_permissions (portalid, addon, permissionkey, resourcefile)
SELECT NULL, 'Core', k, 'DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources'
FROM unnest(ARRAY['DOCADMIN', 'WEBDAV']) k
WHERE NOT EXISTS (SELECT 1 FROM dbo.dmx_permissions p WHERE p.portalid IS NULL AND p.permissionkey = k);

INSERT INTO dbo.dmx_providers (providerid, provider, providername, providertype)
SELECT v.id, v.provider, v.name, v.type FROM (VALUES
    (1, 'Welnovel.DNN.Modules.DMX.Services.Storage.FileStorageProvider.FileStorageProvider, Welnovel.DNN.Modules.DMX', 'FileStorageProvider', 1),
    (2, 'Welnovel.DNN.Modules.DMX.Services.Storage.S3StorageProvider.S3StorageProvider, Welnovel.DNN.Modules.DMX', 'S3StorageProvider', 1),
    (3, 'Welnovel.DNN.Modules.DMX.Services.Storage.SqlStorageProvider.SqlStorageProvider, Welnovel.DNN.Modules.DMX', 'SqlStorageProvider', 1),
    (4, 'Welnovel.DNN.Modules.DMX.Services.Search.LuceneSearchProvider.LuceneSearchProvider, Welnovel.DNN.Modules.DMX', 'LuceneSearchProvider', 2),
    (5, 'Welnovel.DNN.Modules.DMX.Services.Search.IndexingServiceSearchProvider.IndexingServiceSearchProvider, Welnovel.DNN.Modules.DMX', 'IndexingServiceSearchProvider', 2),
    (6, 'Welnovel.DNN.Modules.DMX.Services.Upload.JsUploadProvider.JsUploadProvider, Welnovel.DNN.Modules.DMX', 'JsUploadProvider', 3),
    (7, 'Welnovel.DNN.Modules.DMX.Services.Upload.AspnetUploadProvider.AspnetUploadProvider, Welnovel.DNN.Modules.DMX', 'AspnetUploadProvider', 3),
    (8, 'Welnovel.DNN.Modules.DMX.Services.Upload.CAUploadProvider.CAUploadProvider, Welnovel.DNN.Modules.DMX', 'CAUploadProvider', 3),
    (9, 'Welnovel.DNN.Modules.DMX.Services.Upload.RadUploadProvider.RadUploadProvider, Welnovel.DNN.Modules.DMX', 'RadUploadProvider', 3)
) v (id, provider, name, type)
WHERE NOT EXISTS (SELECT 1 FROM dbo.dmx_providers p WHERE p.providername = v.name);
-- The Silverlight upload provider is not offered: its uploader control is not in the repository.
DELETE FROM dbo.dmx_providers WHERE providername = 'SilverlightUploadProvider';
DO $$ BEGIN PERFORM setval(pg_get_serial_sequence('dbo.dmx_providers', 'providerid'), (SELECT max(providerid) FROM dbo.dmx_providers)); END $$;
