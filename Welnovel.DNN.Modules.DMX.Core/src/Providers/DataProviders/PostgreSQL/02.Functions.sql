-- The three functions the module's inline SQL names (DMX_fn_GetEntriesLocalized, DMX_fn_GetPath,
-- DMX_fn_UrlEncode) and the helpers the procedure functions share.
-- Every function of this schema is dropped first, so the files re-apply after a signature changed.
DO $$
DECLARE f regprocedure;
BEGIN
    FOR f IN SELECT p.oid::regprocedure FROM pg_proc p JOIN pg_namespace n ON n.oid = p.pronamespace
             WHERE n.nspname = 'dbo' AND (p.proname LIKE 'dmx\_%' OR p.proname IN ('getdatabaseversion', 'getschedule', 'getschedulehistory', 'issuperuser'))
    LOOP
        EXECUTE 'DROP FUNCTION ' || f || ' CASCADE';
    END LOOP;
END $$;
DROP TYPE IF EXISTS dbo.dmx_entryrow CASCADE;

-- One entry as every entry reader returns it: the entry's columns with Title and Remarks in the asked
-- locale, the locale found (NULL: base text), IsCollection, and the columns of its entry type's extension.
CREATE TYPE dbo.dmx_entryrow AS (
    entryid int, portalid int, author citext, collectionid int, created timestamp, deleted smallint,
    entry citext, entrytype citext, filesize bigint, hidden smallint, inheritattributes smallint,
    isapproved smallint, keywords citext, lastmodified timestamp, lastversionid int, lockedby int,
    lockeduntil timestamp, lockkey uuid, md5hash text, originalfilename citext, owner int, path text,
    permissionsonlybyadmin smallint, remarks citext, state text, storageproviderid int, thumbnail text,
    title citext, version int, versionstokeep int, workflowid text, publishfrom timestamp, publishto timestamp,
    locale citext, iscollection smallint,
    accessrights text, addon citext, controltoload text, custom citext, downloadurl text, editcontrol text,
    entrytypes citext, extensionkey citext, icon16 text, icon32 text, isprivate smallint, mimetype text,
    nodepattern text, resourcefile text, settingscontrol text, viewbydefault smallint, viewcontrol text
);

CREATE FUNCTION dbo.dmx_fn_getentrieslocalized(p_locale citext) RETURNS SETOF dbo.dmx_entryrow
LANGUAGE sql STABLE AS $$
    SELECT e.entryid, e.portalid, e.author, e.collectionid, e.created, e.deleted, e.entry, e.entrytype, e.filesize,
           e.hidden, e.inheritattributes, e.isapproved, e.keywords, e.lastmodified, e.lastversionid, e.lockedby,
           e.lockeduntil, e.lockkey, e.md5hash, e.originalfilename, e.owner, e.path, e.permissionsonlybyadmin,
           COALESCE(ml.remarks, e.remarks), e.state, e.storageproviderid, e.thumbnail, COALESCE(ml.title, e.title),
           e.version, e.versionstokeep, e.workflowid, e.publishfrom, e.publishto,
           ml.locale, CASE WHEN e.entrytype LIKE 'Collection%' THEN 1 ELSE 0 END::smallint,
           x.accessrights, x.addon, x.controltoload, x.custom, x.downloadurl, x.editcontrol, x.entrytypes,
           x.extensionkey, x.icon16, x.icon32, x.isprivate, x.mimetype, x.nodepattern, x.resourcefile,
           x.settingscontrol, x.viewbydefault, x.viewcontrol
    FROM dbo.dmx_entries e
    LEFT JOIN dbo.dmx_entriesml ml ON ml.entryid = e.entryid AND ml.locale = p_locale
    LEFT JOIN dbo.dmx_extensions x ON x.portalid = e.portalid AND x.extensionkey = e.entrytype
$$;

-- '/'-separated titles (in the locale) from the root down to the entry, e.g. '/Library/Reports/Q3'.
CREATE FUNCTION dbo.dmx_fn_getpath(p_entryid int, p_portalid int, p_locale citext) RETURNS text
LANGUAGE sql STABLE AS $$
    WITH RECURSIVE up (entryid, collectionid, title, depth) AS (
        SELECT e.entryid, e.collectionid, COALESCE(ml.title, e.title), 0
        FROM dbo.dmx_entries e LEFT JOIN dbo.dmx_entriesml ml ON ml.entryid = e.entryid AND ml.locale = p_locale
        WHERE e.entryid = p_entryid AND e.portalid = p_portalid
        UNION ALL
        SELECT e.entryid, e.collectionid, COALESCE(ml.title, e.title), up.depth + 1
        FROM up JOIN dbo.dmx_entries e ON e.entryid = up.collectionid
        LEFT JOIN dbo.dmx_entriesml ml ON ml.entryid = e.entryid AND ml.locale = p_locale
        WHERE up.depth < 100)
    SELECT COALESCE(string_agg('/' || COALESCE(title, ''), '' ORDER BY depth DESC), '') FROM up
$$;

-- URL-encodes UTF-8 text, keeping letters, digits, '/', '.', '_', '~' and '-'.
CREATE FUNCTION dbo.dmx_fn_urlencode(p_text text) RETURNS text
LANGUAGE plpgsql IMMUTABLE AS $$
DECLARE
    b bytea := convert_to(COALESCE(p_text, ''), 'UTF8');
    r text := '';
    c int;
BEGIN
    FOR i IN 0 .. length(b) - 1 LOOP
        c := get_byte(b, i);
        IF c < 128 AND chr(c) ~ '[A-Za-z0-9/._~-]' THEN
            r := r || chr(c);
        ELSE
            r := r || '%' || upper(lpad(to_hex(c), 2, '0'));
        END IF;
    END LOOP;
    RETURN r;
END $$;

-- The roles a user holds now (DNN's UserRoles with their effective and expiry dates).
CREATE FUNCTION dbo.dmx_fn_userroles(p_userid int) RETURNS SETOF int
LANGUAGE sql STABLE AS $$
    SELECT ur.roleid FROM dbo.userroles ur
    WHERE ur.userid = p_userid
      AND (ur.effectivedate IS NULL OR ur.effectivedate <= LOCALTIMESTAMP)
      AND (ur.expirydate IS NULL OR ur.expirydate > LOCALTIMESTAMP)
$$;

-- Whether a grant row (entry, application or permission permission) gives the user access: allowed, not
-- expired, and for the user (user row), a role the user holds, all users (RoleId -1) or, for an anonymous
-- user (UserId -1), unauthenticated users (RoleId -3). UserId -10 stands for no user: every role row applies.
CREATE FUNCTION dbo.dmx_fn_grantapplies(p_roleid int, p_grantuserid int, p_expires timestamp, p_allowaccess smallint, p_userid int)
RETURNS boolean LANGUAGE sql STABLE AS $$
    SELECT p_allowaccess = 1 AND (p_expires IS NULL OR p_expires > LOCALTIMESTAMP)
       AND (p_grantuserid = p_userid OR p_roleid = -1 OR (p_roleid = -3 AND p_userid = -1)
            OR (p_grantuserid = -10 AND p_roleid >= 0 AND p_roleid IN (SELECT dbo.dmx_fn_userroles(p_userid))))
$$;

CREATE FUNCTION dbo.dmx_fn_hasentrypermission(p_entryid int, p_permissionkey citext, p_userid int) RETURNS boolean
LANGUAGE sql STABLE AS $$
    SELECT EXISTS (SELECT 1 FROM dbo.dmx_entrypermissions ep
                   JOIN dbo.dmx_permissions pt ON pt.permissionid = ep.permissionid
                   WHERE ep.entryid = p_entryid AND pt.permissionkey = p_permissionkey
                     AND dbo.dmx_fn_grantapplies(ep.roleid, ep.userid, ep.expires, ep.allowaccess, p_userid))
$$;

-- A document administrator of the portal, as DMXUser decides it: superuser, member of the portal's
-- administrator role, or holder of the DOCADMIN application permission.
CREATE FUNCTION dbo.dmx_fn_isdocadmin(p_portalid int, p_userid int) RETURNS boolean
LANGUAGE sql STABLE AS $$
    SELECT p_userid > -1 AND (
           EXISTS (SELECT 1 FROM dbo.users u WHERE u.userid = p_userid AND u.issuperuser::int = 1)
        OR EXISTS (SELECT 1 FROM dbo.portals p WHERE p.portalid = p_portalid
                     AND p.administratorroleid IN (SELECT dbo.dmx_fn_userroles(p_userid)))
        OR EXISTS (SELECT 1 FROM dbo.dmx_applicationpermissions ap
                   JOIN dbo.dmx_permissions pt ON pt.permissionid = ap.permissionid
                   WHERE ap.portalid = p_portalid AND pt.permissionkey = 'DOCADMIN'
                     AND dbo.dmx_fn_grantapplies(ap.roleid, ap.userid, ap.expires, ap.allowaccess, p_userid)))
$$;

-- An entry type matches a type that is the same or one of its parents: 'File.Image.Png' matches 'File'.
CREATE FUNCTION dbo.dmx_fn_typematches(p_entrytype citext, p_type citext) RETURNS boolean
LANGUAGE sql IMMUTABLE AS $$
    SELECT p_entrytype = p_type OR p_entrytype LIKE p_type || '.%'
$$;

-- Recomputes Path ('0;' || ancestors || EntryId || ';') for the entries under p_entryid (0: the portal).
CREATE FUNCTION dbo.dmx_fn_updatepaths(p_portalid int, p_entryid int) RETURNS void
LANGUAGE sql AS $$
    WITH RECURSIVE tree (entryid, path) AS (
        SELECT e.entryid, COALESCE((SELECT c.path FROM dbo.dmx_entries c WHERE c.entryid = e.collectionid AND e.collectionid > 0), '0;') || e.entryid || ';'
        FROM dbo.dmx_entries e
        WHERE e.portalid = p_portalid AND ((p_entryid > 0 AND e.entryid = p_entryid) OR (p_entryid <= 0 AND e.collectionid = 0))
        UNION ALL
        SELECT e.entryid, tree.path || e.entryid || ';'
        FROM tree JOIN dbo.dmx_entries e ON e.collectionid = tree.entryid AND e.entryid <> tree.entryid
        WHERE length(tree.path) < 4000)
    UPDATE dbo.dmx_entries e SET path = tree.path FROM tree WHERE e.entryid = tree.entryid
$$;
