-- Procedures of the module's services: mailed download keys, extensions, the audit log and its
-- notifications, providers, settings, subscriptions, WebDAV logins, search results, maintenance and the
-- system report. Arguments in the order SqlDataProvider.vb passes them.

-- Download keys ----------------------------------------------------------------------------------------

-- 1 when the key was stored, 0 when the portal already has it (the caller retries with another key).
CREATE FUNCTION dbo.dmx_adddirectaccesskey(p_portalid int, p_downloads int, p_email text, p_entryid int, p_expires timestamp,
    p_key text, p_userid int) RETURNS int
LANGUAGE sql AS $$
    WITH ins AS (
        INSERT INTO dbo.dmx_directaccesskeys (portalid, downloads, email, entryid, expires, key, userid)
        VALUES (p_portalid, p_downloads, p_email, p_entryid, p_expires, p_key, p_userid)
        ON CONFLICT (portalid, key) DO NOTHING RETURNING 1)
    SELECT COALESCE((SELECT 1 FROM ins), 0)
$$;

-- The entry a valid key (not expired, downloads left) opens, counting one download; -1 otherwise.
CREATE FUNCTION dbo.dmx_directaccess(p_portalid int, p_key text) RETURNS int
LANGUAGE sql AS $$
    WITH used AS (
        UPDATE dbo.dmx_directaccesskeys SET downloads = downloads - 1
        WHERE portalid = p_portalid AND key = p_key AND downloads > 0 AND expires > LOCALTIMESTAMP
        RETURNING entryid)
    SELECT COALESCE((SELECT entryid FROM used), -1)
$$;

CREATE FUNCTION dbo.dmx_deletedirectaccesskey(p_portalid int, p_key text) RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_directaccesskeys WHERE portalid = p_portalid AND key = p_key
$$;

CREATE FUNCTION dbo.dmx_cleanupdirectaccesskeys() RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_directaccesskeys WHERE expires <= LOCALTIMESTAMP OR downloads <= 0
$$;

-- A page (StartRowIndex from 0, MaximumRows; 0 or less: all) of the entry's keys, ordered by OrderBy
-- ("COLUMN [ASC|DESC], ..." of the key's columns; anything else leaves the order to the key).
CREATE FUNCTION dbo.dmx_getdirectaccesskeysbyentry(p_entryid int, p_startrowindex int, p_maximumrows int, p_orderby text)
RETURNS TABLE (portalid int, downloads int, email text, entryid int, expires timestamp, key text, userid int)
LANGUAGE plpgsql STABLE AS $$
DECLARE
    orderby text := 'key';
BEGIN
    IF COALESCE(p_orderby, '') ~* '^\s*(PORTALID|DOWNLOADS|EMAIL|ENTRYID|EXPIRES|KEY|USERID)(\s+(ASC|DESC))?(\s*,\s*(PORTALID|DOWNLOADS|EMAIL|ENTRYID|EXPIRES|KEY|USERID)(\s+(ASC|DESC))?)*\s*$' THEN
        orderby := lower(p_orderby);
    END IF;
    RETURN QUERY EXECUTE format(
        'SELECT k.portalid, k.downloads, k.email, k.entryid, k.expires, k.key, k.userid FROM dbo.dmx_directaccesskeys k
         WHERE k.entryid = $1 ORDER BY %s OFFSET greatest($2, 0) LIMIT CASE WHEN $3 > 0 THEN $3 END', orderby)
        USING p_entryid, p_startrowindex, p_maximumrows;
END $$;

-- Extensions (EXT) -------------------------------------------------------------------------------------

CREATE FUNCTION dbo.dmx_getextension(p_extensionkey citext, p_portalid int) RETURNS SETOF dbo.dmx_extensions
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_extensions x WHERE x.extensionkey = p_extensionkey AND x.portalid = p_portalid
$$;

CREATE FUNCTION dbo.dmx_addextension(p_portalid int, p_accessrights text, p_addon citext, p_controltoload text, p_custom citext,
    p_downloadurl text, p_editcontrol text, p_entrytypes citext, p_extensionkey citext, p_icon16 text, p_icon32 text,
    p_isprivate smallint, p_mimetype text, p_nodepattern text, p_resourcefile text, p_settingscontrol text,
    p_viewbydefault smallint, p_viewcontrol text) RETURNS void
LANGUAGE sql AS $$
    INSERT INTO dbo.dmx_extensions (portalid, accessrights, addon, controltoload, custom, downloadurl, editcontrol, entrytypes,
        extensionkey, icon16, icon32, isprivate, mimetype, nodepattern, resourcefile, settingscontrol, viewbydefault, viewcontrol)
    VALUES (p_portalid, p_accessrights, p_addon, p_controltoload, p_custom, p_downloadurl, p_editcontrol, p_entrytypes,
        p_extensionkey, p_icon16, p_icon32, p_isprivate, p_mimetype, p_nodepattern, p_resourcefile, p_settingscontrol,
        p_viewbydefault, p_viewcontrol)
$$;

CREATE FUNCTION dbo.dmx_updateextension(p_portalid int, p_accessrights text, p_addon citext, p_controltoload text, p_custom citext,
    p_downloadurl text, p_editcontrol text, p_entrytypes citext, p_extensionkey citext, p_icon16 text, p_icon32 text,
    p_isprivate smallint, p_mimetype text, p_nodepattern text, p_resourcefile text, p_settingscontrol text,
    p_viewbydefault smallint, p_viewcontrol text) RETURNS void
LANGUAGE sql AS $$
    UPDATE dbo.dmx_extensions SET accessrights = p_accessrights, addon = p_addon, controltoload = p_controltoload,
        custom = p_custom, downloadurl = p_downloadurl, editcontrol = p_editcontrol, entrytypes = p_entrytypes,
        icon16 = p_icon16, icon32 = p_icon32, isprivate = p_isprivate, mimetype = p_mimetype, nodepattern = p_nodepattern,
        resourcefile = p_resourcefile, settingscontrol = p_settingscontrol, viewbydefault = p_viewbydefault,
        viewcontrol = p_viewcontrol
    WHERE portalid = p_portalid AND extensionkey = p_extensionkey
$$;

CREATE FUNCTION dbo.dmx_deleteextension(p_extensionkey citext, p_portalid int) RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_extensions WHERE extensionkey = p_extensionkey AND portalid = p_portalid
$$;

CREATE FUNCTION dbo.dmx_getextensionsbyaddon(p_addonkey citext) RETURNS SETOF dbo.dmx_extensions
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_extensions x WHERE x.addon = p_addonkey ORDER BY x.portalid, x.extensionkey
$$;

CREATE FUNCTION dbo.dmx_getextensionsbyportal(p_portalid int) RETURNS SETOF dbo.dmx_extensions
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_extensions x WHERE x.portalid = p_portalid ORDER BY x.extensionkey
$$;

-- The audit log (LOG: LogId, PortalId, Action, Datime, EntryId, UserId) --------------------------------

CREATE FUNCTION dbo.dmx_getlog(p_logid int)
RETURNS TABLE (logid int, portalid int, action citext, datime timestamp, entryid int, userid int)
LANGUAGE sql STABLE AS $$
    SELECT l.logid, l.portalid, l.action, l.datime, l.entryid, l.userid FROM dbo.dmx_log l WHERE l.logid = p_logid
$$;

-- Returns the new LogId.
CREATE FUNCTION dbo.dmx_addlog(p_portalid int, p_action citext, p_datime timestamp, p_entryid int, p_userid int) RETURNS int
LANGUAGE sql AS $$
    INSERT INTO dbo.dmx_log (portalid, action, datime, entryid, userid) VALUES (p_portalid, p_action, p_datime, p_entryid, p_userid)
    RETURNING logid
$$;

CREATE FUNCTION dbo.dmx_updatelog(p_portalid int, p_action citext, p_datime timestamp, p_entryid int, p_logid int, p_userid int) RETURNS void
LANGUAGE sql AS $$
    UPDATE dbo.dmx_log SET portalid = p_portalid, action = p_action, datime = p_datime, entryid = p_entryid, userid = p_userid
    WHERE logid = p_logid
$$;

CREATE FUNCTION dbo.dmx_deletelog(p_logid int) RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_log WHERE logid = p_logid
$$;

-- The entry's log, newest first, with the user's display name; MaxRecords 0 or less: all of it.
CREATE FUNCTION dbo.dmx_getlogsbyentry(p_entryid int, p_maxrecords int)
RETURNS TABLE (logid int, portalid int, action citext, datime timestamp, entryid int, userid int, displayname text)
LANGUAGE sql STABLE AS $$
    SELECT l.logid, l.portalid, l.action, l.datime, l.entryid, l.userid, u.displayname::text
    FROM dbo.dmx_log l LEFT JOIN dbo.users u ON u.userid = l.userid
    WHERE l.entryid = p_entryid ORDER BY l.datime DESC, l.logid DESC
    LIMIT CASE WHEN p_maxrecords > 0 THEN p_maxrecords END
$$;

CREATE FUNCTION dbo.dmx_getlogsbyportal(p_portalid int)
RETURNS TABLE (logid int, portalid int, action citext, datime timestamp, entryid int, userid int)
LANGUAGE sql STABLE AS $$
    SELECT l.logid, l.portalid, l.action, l.datime, l.entryid, l.userid FROM dbo.dmx_log l
    WHERE l.portalid = p_portalid ORDER BY l.datime DESC, l.logid DESC
$$;

CREATE FUNCTION dbo.dmx_getlogsbyuser(p_userid int)
RETURNS TABLE (logid int, portalid int, action citext, datime timestamp, entryid int, userid int)
LANGUAGE sql STABLE AS $$
    SELECT l.logid, l.portalid, l.action, l.datime, l.entryid, l.userid FROM dbo.dmx_log l
    WHERE l.userid = p_userid ORDER BY l.datime DESC, l.logid DESC
$$;

CREATE FUNCTION dbo.dmx_getlogbytime(p_portalid int, p_starttime timestamp, p_endtime timestamp)
RETURNS TABLE (logid int, portalid int, action citext, datime timestamp, entryid int, userid int)
LANGUAGE sql STABLE AS $$
    SELECT l.logid, l.portalid, l.action, l.datime, l.entryid, l.userid FROM dbo.dmx_log l
    WHERE l.portalid = p_portalid AND l.datime >= p_starttime AND l.datime <= p_endtime ORDER BY l.datime, l.logid
$$;

-- When the action last happened to the entry (NULL: never; the caller reads that as Date.MinValue).
CREATE FUNCTION dbo.dmx_getlastactionevent(p_entryid int, p_action citext) RETURNS timestamp
LANGUAGE sql STABLE AS $$
    SELECT max(l.datime) FROM dbo.dmx_log l WHERE l.entryid = p_entryid AND l.action = p_action
$$;

-- The log follows the content to its new row (a backup made of an entry).
CREATE FUNCTION dbo.dmx_movelog(p_oldentryid int, p_newentryid int) RETURNS void
LANGUAGE sql AS $$
    UPDATE dbo.dmx_log SET entryid = p_newentryid WHERE entryid = p_oldentryid
$$;

-- Log types (LOGTYPE): what an action notifies -----------------------------------------------------------

CREATE FUNCTION dbo.dmx_getlogtype(p_logtypekey citext, p_portalid int) RETURNS SETOF dbo.dmx_logtypes
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_logtypes t WHERE t.logtypekey = p_logtypekey AND t.portalid = p_portalid
$$;

CREATE FUNCTION dbo.dmx_addlogtype(p_portalid int, p_attachfile smallint, p_customsend smallint, p_logtypekey citext,
    p_notifyapprovers text, p_notifyaudit smallint, p_notifyeditors text, p_notifyowner text, p_notifyself text,
    p_notifysubscribers text, p_resourcefile text) RETURNS void
LANGUAGE sql AS $$
    INSERT INTO dbo.dmx_logtypes (portalid, attachfile, customsend, logtypekey, notifyapprovers, notifyaudit, notifyeditors,
        notifyowner, notifyself, notifysubscribers, resourcefile)
    VALUES (p_portalid, p_attachfile, p_customsend, p_logtypekey, p_notifyapprovers, p_notifyaudit, p_notifyeditors,
        p_notifyowner, p_notifyself, p_notifysubscribers, p_resourcefile)
$$;

CREATE FUNCTION dbo.dmx_updatelogtype(p_portalid int, p_attachfile smallint, p_customsend smallint, p_logtypekey citext,
    p_notifyapprovers text, p_notifyaudit smallint, p_notifyeditors text, p_notifyowner text, p_notifyself text,
    p_notifysubscribers text, p_resourcefile text) RETURNS void
LANGUAGE sql AS $$
    UPDATE dbo.dmx_logtypes SET attachfile = p_attachfile, customsend = p_customsend, notifyapprovers = p_notifyapprovers,
        notifyaudit = p_notifyaudit, notifyeditors = p_notifyeditors, notifyowner = p_notifyowner, notifyself = p_notifyself,
        notifysubscribers = p_notifysubscribers, resourcefile = p_resourcefile
    WHERE portalid = p_portalid AND logtypekey = p_logtypekey
$$;

CREATE FUNCTION dbo.dmx_deletelogtype(p_logtypekey citext, p_portalid int) RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_logtypes WHERE logtypekey = p_logtypekey AND portalid = p_portalid
$$;

CREATE FUNCTION dbo.dmx_getlogtypes(p_portalid int) RETURNS SETOF dbo.dmx_logtypes
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_logtypes t WHERE t.portalid = p_portalid ORDER BY t.logtypekey
$$;

-- Notifications (NOTIF and the LOG line it is about) -------------------------------------------------

CREATE FUNCTION dbo.dmx_fn_notifications()
RETURNS TABLE (portalid int, logid int, sent timestamp, template text, recipientuserid int, action citext, datime timestamp,
               entryid int, userid int)
LANGUAGE sql STABLE AS $$
    SELECT n.portalid, n.logid, n.sent, n.template, n.userid, l.action, l.datime, l.entryid, l.userid
    FROM dbo.dmx_notifications n JOIN dbo.dmx_log l ON l.logid = n.logid
$$;

CREATE FUNCTION dbo.dmx_getnotification(p_logid int, p_userid int)
RETURNS TABLE (portalid int, logid int, sent timestamp, template text, recipientuserid int, action citext, datime timestamp,
               entryid int, userid int)
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_notifications() n WHERE n.logid = p_logid AND n.recipientuserid = p_userid
$$;

CREATE FUNCTION dbo.dmx_addnotification(p_portalid int, p_logid int, p_sent timestamp, p_template text, p_userid int) RETURNS void
LANGUAGE sql AS $$
    INSERT INTO dbo.dmx_notifications (portalid, logid, sent, template, userid) VALUES (p_portalid, p_logid, p_sent, p_template, p_userid)
    ON CONFLICT (logid, userid) DO UPDATE SET sent = excluded.sent, template = excluded.template
$$;

CREATE FUNCTION dbo.dmx_updatenotification(p_portalid int, p_logid int, p_sent timestamp, p_template text, p_userid int) RETURNS void
LANGUAGE sql AS $$
    UPDATE dbo.dmx_notifications SET portalid = p_portalid, sent = p_sent, template = p_template WHERE logid = p_logid AND userid = p_userid
$$;

CREATE FUNCTION dbo.dmx_deletenotification(p_logid int, p_userid int) RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_notifications WHERE logid = p_logid AND userid = p_userid
$$;

CREATE FUNCTION dbo.dmx_getunsentnotifications(p_portalid int, p_userid int)
RETURNS TABLE (portalid int, logid int, sent timestamp, template text, recipientuserid int, action citext, datime timestamp,
               entryid int, userid int)
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_notifications() n WHERE n.portalid = p_portalid AND n.recipientuserid = p_userid AND n.sent IS NULL
    ORDER BY n.datime, n.logid
$$;

-- The users with unsent notifications in the portal.
CREATE FUNCTION dbo.dmx_getuserstonotify(p_portalid int) RETURNS TABLE (userid int)
LANGUAGE sql STABLE AS $$
    SELECT DISTINCT n.userid FROM dbo.dmx_notifications n WHERE n.portalid = p_portalid AND n.sent IS NULL ORDER BY n.userid
$$;

-- Notifications of users that no longer exist.
CREATE FUNCTION dbo.dmx_removeoldusernotifications() RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_notifications n WHERE NOT EXISTS (SELECT 1 FROM dbo.users u WHERE u.userid = n.userid)
$$;

-- Providers (PROV) ------------------------------------------------------------------------------------

CREATE FUNCTION dbo.dmx_getprovider(p_providerid int) RETURNS SETOF dbo.dmx_providers
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_providers p WHERE p.providerid = p_providerid
$$;

CREATE FUNCTION dbo.dmx_addprovider(p_provider text, p_providername citext, p_providertype int) RETURNS int
LANGUAGE sql AS $$
    INSERT INTO dbo.dmx_providers (provider, providername, providertype) VALUES (p_provider, p_providername, p_providertype)
    RETURNING providerid
$$;

CREATE FUNCTION dbo.dmx_updateprovider(p_provider text, p_providerid int, p_providername citext, p_providertype int) RETURNS void
LANGUAGE sql AS $$
    UPDATE dbo.dmx_providers SET provider = p_provider, providername = p_providername, providertype = p_providertype
    WHERE providerid = p_providerid
$$;

CREATE FUNCTION dbo.dmx_deleteprovider(p_providerid int) RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_providers WHERE providerid = p_providerid
$$;

CREATE FUNCTION dbo.dmx_listproviders() RETURNS SETOF dbo.dmx_providers
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_providers p ORDER BY p.providertype, p.providerid
$$;

CREATE FUNCTION dbo.dmx_getprovidersbytype(p_providertype int) RETURNS SETOF dbo.dmx_providers
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_providers p WHERE p.providertype = p_providertype ORDER BY p.providerid
$$;

-- Settings (portal -1: host-wide) and the module's host settings --------------------------------------

CREATE FUNCTION dbo.dmx_getsetting(p_portalid int, p_settingname citext) RETURNS TABLE (settingname citext, settingvalue text)
LANGUAGE sql STABLE AS $$
    SELECT s.settingname, s.settingvalue FROM dbo.dmx_settings s WHERE s.portalid = p_portalid AND s.settingname = p_settingname
$$;

CREATE FUNCTION dbo.dmx_getsettings(p_portalid int) RETURNS TABLE (settingname citext, settingvalue text)
LANGUAGE sql STABLE AS $$
    SELECT s.settingname, s.settingvalue FROM dbo.dmx_settings s WHERE s.portalid = p_portalid ORDER BY s.settingname
$$;

CREATE FUNCTION dbo.dmx_setsetting(p_portalid int, p_settingname citext, p_settingvalue text) RETURNS void
LANGUAGE sql AS $$
    INSERT INTO dbo.dmx_settings (portalid, settingname, settingvalue) VALUES (p_portalid, p_settingname, p_settingvalue)
    ON CONFLICT (portalid, settingname) DO UPDATE SET settingvalue = excluded.settingvalue
$$;

CREATE FUNCTION dbo.dmx_deletesetting(p_portalid int, p_settingname citext) RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_settings WHERE portalid = p_portalid AND settingname = p_settingname
$$;

CREATE FUNCTION dbo.dmx_deletesettings(p_portalid int) RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_settings WHERE portalid = p_portalid
$$;

-- Adding a host setting that exists fails (the caller then updates it).
CREATE FUNCTION dbo.dmx_addhostsetting(p_settingname citext, p_settingvalue text) RETURNS void
LANGUAGE sql AS $$
    INSERT INTO dbo.dmx_hostsettings (settingname, settingvalue) VALUES (p_settingname, p_settingvalue)
$$;

CREATE FUNCTION dbo.dmx_gethostsetting(p_settingname citext) RETURNS TABLE (settingname citext, settingvalue text)
LANGUAGE sql STABLE AS $$
    SELECT h.settingname, h.settingvalue FROM dbo.dmx_hostsettings h WHERE h.settingname = p_settingname
$$;

CREATE FUNCTION dbo.dmx_updatehostsetting(p_settingname citext, p_settingvalue text) RETURNS void
LANGUAGE sql AS $$
    INSERT INTO dbo.dmx_hostsettings (settingname, settingvalue) VALUES (p_settingname, p_settingvalue)
    ON CONFLICT (settingname) DO UPDATE SET settingvalue = excluded.settingvalue
$$;

-- Subscriptions (SUBS: EntryId, UserId, LastAccess) ----------------------------------------------------

CREATE FUNCTION dbo.dmx_getsubscription(p_entryid int, p_userid int) RETURNS TABLE (entryid int, userid int, lastaccess timestamp)
LANGUAGE sql STABLE AS $$
    SELECT s.entryid, s.userid, s.lastaccess FROM dbo.dmx_subscriptions s WHERE s.entryid = p_entryid AND s.userid = p_userid
$$;

CREATE FUNCTION dbo.dmx_addsubscription(p_entryid int, p_lastaccess timestamp, p_userid int) RETURNS void
LANGUAGE sql AS $$
    INSERT INTO dbo.dmx_subscriptions (entryid, userid, lastaccess) VALUES (p_entryid, p_userid, COALESCE(p_lastaccess, LOCALTIMESTAMP))
    ON CONFLICT (entryid, userid) DO UPDATE SET lastaccess = excluded.lastaccess
$$;

CREATE FUNCTION dbo.dmx_updatesubscription(p_entryid int, p_lastaccess timestamp, p_userid int) RETURNS void
LANGUAGE sql AS $$
    UPDATE dbo.dmx_subscriptions SET lastaccess = p_lastaccess WHERE entryid = p_entryid AND userid = p_userid
$$;

CREATE FUNCTION dbo.dmx_deletesubscription(p_entryid int, p_userid int) RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_subscriptions WHERE entryid = p_entryid AND userid = p_userid
$$;

CREATE FUNCTION dbo.dmx_getsubscriptionsbyentry(p_entryid int) RETURNS TABLE (entryid int, userid int, lastaccess timestamp)
LANGUAGE sql STABLE AS $$
    SELECT s.entryid, s.userid, s.lastaccess FROM dbo.dmx_subscriptions s WHERE s.entryid = p_entryid ORDER BY s.userid
$$;

-- Subscriptions that cover the entry: on the entry itself or on a folder above it.
CREATE FUNCTION dbo.dmx_getsubscriptionsforentry(p_entryid int) RETURNS TABLE (entryid int, userid int, lastaccess timestamp)
LANGUAGE sql STABLE AS $$
    SELECT s.entryid, s.userid, s.lastaccess FROM dbo.dmx_subscriptions s JOIN dbo.dmx_entries e ON e.entryid = p_entryid
    WHERE (';' || e.path) LIKE '%;' || s.entryid || ';%' ORDER BY s.userid, s.entryid
$$;

CREATE FUNCTION dbo.dmx_getsubscriptionsbyuser(p_userid int) RETURNS TABLE (entryid int, userid int, lastaccess timestamp)
LANGUAGE sql STABLE AS $$
    SELECT s.entryid, s.userid, s.lastaccess FROM dbo.dmx_subscriptions s WHERE s.userid = p_userid ORDER BY s.entryid
$$;

-- Subscriptions of users that no longer exist.
CREATE FUNCTION dbo.dmx_removeoldusersubscriptions() RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_subscriptions s WHERE NOT EXISTS (SELECT 1 FROM dbo.users u WHERE u.userid = s.userid)
$$;

-- The user looked at the entry: a subscription to it is no longer "changed".
CREATE FUNCTION dbo.dmx_useraccess(p_userid int, p_entryid int) RETURNS void
LANGUAGE sql AS $$
    UPDATE dbo.dmx_subscriptions SET lastaccess = LOCALTIMESTAMP WHERE userid = p_userid AND entryid = p_entryid
$$;

-- WebDAV digest logins ---------------------------------------------------------------------------------

CREATE FUNCTION dbo.dmx_getwebdavlogin(p_userid int, p_portalid int) RETURNS TABLE (userid int, portalid int, ha1 text, realm text)
LANGUAGE sql STABLE AS $$
    SELECT w.userid, w.portalid, w.ha1, w.realm FROM dbo.dmx_webdavlogins w WHERE w.userid = p_userid AND w.portalid = p_portalid
$$;

CREATE FUNCTION dbo.dmx_setwebdavlogin(p_userid int, p_portalid int, p_ha1 text, p_realm text) RETURNS void
LANGUAGE sql AS $$
    INSERT INTO dbo.dmx_webdavlogins (userid, portalid, ha1, realm) VALUES (p_userid, p_portalid, p_ha1, p_realm)
    ON CONFLICT (userid, portalid) DO UPDATE SET ha1 = excluded.ha1, realm = excluded.realm
$$;

-- Search results ----------------------------------------------------------------------------------------

-- Folds a search's rows into one per entry: hits and rank add up, the first extract stays.
CREATE FUNCTION dbo.dmx_searchresultsclean(p_searchid citext) RETURNS void
LANGUAGE sql AS $$
    WITH gone AS (DELETE FROM dbo.dmx_searchresults WHERE searchid = p_searchid RETURNING *)
    INSERT INTO dbo.dmx_searchresults (searchid, entryid, rank, extract, hits)
    SELECT p_searchid, entryid, sum(rank), max(NULLIF(extract, '')), sum(hits) FROM gone GROUP BY entryid
$$;

-- Keeps the hits of a search that matched at least NrHits terms and that pass the filters (inside the
-- collection, in the category (-1: any), the live version, not deleted, approved), at most
-- MaxSearchResults of them (0 or less: all), best first.
CREATE FUNCTION dbo.dmx_limitsearch(p_portalid int, p_searchid citext, p_collectionid int, p_categoryid int, p_onlylastversion smallint,
    p_hidedeleted smallint, p_onlyapproved smallint, p_nrhits int, p_maxsearchresults int) RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_searchresults sr
    WHERE sr.searchid = p_searchid AND (sr.hits < p_nrhits OR NOT EXISTS (
        SELECT 1 FROM dbo.dmx_entries e
        WHERE e.entryid = sr.entryid AND e.portalid = p_portalid
          AND (p_collectionid <= 0 OR (';' || e.path) LIKE '%;' || p_collectionid || ';_%')
          AND (p_categoryid = -1 OR EXISTS (SELECT 1 FROM dbo.dmx_entrycategories ec WHERE ec.entryid = e.entryid AND ec.categoryid = p_categoryid))
          AND (p_onlylastversion = 0 OR e.entryid = e.lastversionid)
          AND (p_hidedeleted = 0 OR e.deleted = 0)
          AND (p_onlyapproved = 0 OR e.isapproved = 1)));
    DELETE FROM dbo.dmx_searchresults sr
    WHERE sr.searchid = p_searchid AND p_maxsearchresults > 0
      AND sr.entryid NOT IN (SELECT s.entryid FROM dbo.dmx_searchresults s WHERE s.searchid = p_searchid
                             ORDER BY s.hits DESC, s.rank DESC, s.entryid LIMIT p_maxsearchresults);
$$;

-- Maintenance -------------------------------------------------------------------------------------------

-- Removes what nothing refers to any more: search results of earlier days, grants, categories and
-- values of entries gone, expired download keys.
CREATE FUNCTION dbo.dmx_dbcleanup() RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_searchresults WHERE searchid NOT LIKE to_char(LOCALTIMESTAMP, 'YYYYMMDD') || '%';
    SELECT dbo.dmx_cleanupdirectaccesskeys();
    DELETE FROM dbo.dmx_subscriptions s WHERE s.entryid > 0 AND NOT EXISTS (SELECT 1 FROM dbo.dmx_entries e WHERE e.entryid = s.entryid);
    DELETE FROM dbo.dmx_attributes a WHERE a.collectionid > 0 AND NOT EXISTS (SELECT 1 FROM dbo.dmx_entries e WHERE e.entryid = a.collectionid);
$$;

-- A blob of the SQL storage provider goes.
CREATE FUNCTION dbo.dmx_deletefromrepository(p_blobid int) RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_repository WHERE blobid = p_blobid
$$;

-- System report and DNN procedures -------------------------------------------------------------------

CREATE FUNCTION dbo.dmx_getportal(p_portalid int, p_locale citext) RETURNS SETOF dbo.portals
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.portals p WHERE p.portalid = p_portalid
$$;

-- Per portal: the module's documents, folders, versions and stored bytes.
CREATE FUNCTION dbo.dmx_fn_portalusage()
RETURNS TABLE ("PortalId" int, "Documents" bigint, "Collections" bigint, "Versions" bigint, "Deleted" bigint, "TotalSize" bigint)
LANGUAGE sql STABLE AS $$
    SELECT e.portalid,
           count(*) FILTER (WHERE e.entryid = e.lastversionid AND e.entrytype NOT LIKE 'Collection%'),
           count(*) FILTER (WHERE e.entryid = e.lastversionid AND e.entrytype LIKE 'Collection%'),
           count(*) FILTER (WHERE e.entryid <> e.lastversionid),
           count(*) FILTER (WHERE e.deleted = 1),
           COALESCE(sum(e.filesize) FILTER (WHERE e.entrytype NOT LIKE 'Collection%'), 0)::bigint
    FROM dbo.dmx_entries e GROUP BY e.portalid
$$;

CREATE FUNCTION dbo.dmx_getportaldetails()
RETURNS TABLE ("PortalId" int, "PortalName" text, "Documents" bigint, "Collections" bigint, "TotalSize" bigint)
LANGUAGE sql STABLE AS $$
    SELECT p.portalid, p.portalname::text, COALESCE(u."Documents", 0), COALESCE(u."Collections", 0), COALESCE(u."TotalSize", 0)
    FROM dbo.portals p LEFT JOIN dbo.dmx_fn_portalusage() u ON u."PortalId" = p.portalid ORDER BY p.portalid
$$;

CREATE FUNCTION dbo.dmx_dmxinfo()
RETURNS TABLE ("PortalId" int, "Documents" bigint, "Collections" bigint, "Versions" bigint, "Deleted" bigint, "TotalSize" bigint)
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_portalusage() ORDER BY 1
$$;

-- Where the module is placed: every module instance of Welnovel\DMX with its page.
CREATE FUNCTION dbo.dmx_getmoduleusagelist()
RETURNS TABLE ("PortalId" int, "TabId" int, "TabName" text, "ModuleId" int, "ModuleTitle" text)
LANGUAGE sql STABLE AS $$
    SELECT m.portalid, t.tabid, t.tabname::text, m.moduleid, tm.moduletitle::text
    FROM dbo.modules m
    JOIN dbo.moduledefinitions md ON md.moduledefid = m.moduledefid
    JOIN dbo.desktopmodules dm ON dm.desktopmoduleid = md.desktopmoduleid
    JOIN dbo.tabmodules tm ON tm.moduleid = m.moduleid
    JOIN dbo.tabs t ON t.tabid = tm.tabid
    WHERE dm.modulename = 'Welnovel\DMX' AND m.isdeleted::int = 0
    ORDER BY m.portalid, t.tabid, m.moduleid
$$;

-- Rows and bytes of each of the module's tables.
CREATE FUNCTION dbo.dmx_databaseusage() RETURNS TABLE ("TableName" text, "Rows" bigint, "Bytes" bigint)
LANGUAGE sql STABLE AS $$
    SELECT c.relname::text, GREATEST(c.reltuples, 0)::bigint, pg_total_relation_size(c.oid)
    FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace
    WHERE n.nspname = 'dbo' AND c.relkind = 'r' AND c.relname LIKE 'dmx\_%' ORDER BY c.relname
$$;

-- The host's event log, newest first (the system report picks its date range and count).
CREATE FUNCTION dbo.dmx_geteventlog() RETURNS SETOF dbo.eventlog
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.eventlog l ORDER BY l.logcreatedate DESC, l.logeventid DESC
$$;

-- DNN's own procedure names, as the code calls them.
CREATE FUNCTION dbo.getdatabaseversion() RETURNS TABLE (major int, minor int, build int)
LANGUAGE sql STABLE AS $$
    SELECT v.major, v.minor, v.build FROM dbo.version v ORDER BY v.major DESC, v.minor DESC, v.build DESC LIMIT 1
$$;

-- DNN's schedule (Server '' or any: all items) and its history (ScheduleId -1: all), newest first.
CREATE FUNCTION dbo.getschedule(p_server citext) RETURNS SETOF dbo.schedule
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.schedule s ORDER BY s.scheduleid
$$;

CREATE FUNCTION dbo.getschedulehistory(p_scheduleid int) RETURNS SETOF dbo.schedulehistory
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.schedulehistory h WHERE p_scheduleid = -1 OR h.scheduleid = p_scheduleid ORDER BY h.startdate DESC
$$;
