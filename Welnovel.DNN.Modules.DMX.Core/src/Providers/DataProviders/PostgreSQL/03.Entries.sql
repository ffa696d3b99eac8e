-- Procedures on entries (documents, folders, links), their versions, locks, paths and localized texts.
-- Arguments in the order SqlDataProvider.vb passes them. A "live" row is the head of its version chain
-- (EntryId = LastVersionId). UserId -10 stands for "no user": no permission check.

-- Whether the user may see the entry: no user given, a document administrator, or VIEW on the entry.
CREATE FUNCTION dbo.dmx_fn_canview(p_portalid int, p_entryid int, p_userid int) RETURNS boolean
LANGUAGE sql STABLE AS $$
    SELECT p_userid = -10 OR dbo.dmx_fn_isdocadmin(p_portalid, p_userid) OR dbo.dmx_fn_hasentrypermission(p_entryid, 'VIEW', p_userid)
$$;

CREATE FUNCTION dbo.dmx_getentry(p_entryid int, p_locale citext) RETURNS SETOF dbo.dmx_entryrow
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_getentrieslocalized(p_locale) e WHERE e.entryid = p_entryid
$$;

-- Returns the new EntryId. A new chain (LastVersionId NULL) starts at the new row; a backup copy keeps
-- the chain it is given. No publishing window means always published (SQL Server's datetime range ends).
CREATE FUNCTION dbo.dmx_addentry(p_portalid int, p_author citext, p_collectionid int, p_created timestamp, p_deleted smallint,
    p_entry citext, p_entrytype citext, p_filesize bigint, p_hidden smallint, p_inheritattributes smallint, p_isapproved smallint,
    p_keywords citext, p_lastversionid int, p_lockedby int, p_lockeduntil timestamp, p_lockkey uuid, p_md5hash text,
    p_originalfilename citext, p_owner int, p_permissionsonlybyadmin smallint, p_remarks citext, p_state text,
    p_storageproviderid int, p_thumbnail text, p_title citext, p_version int, p_versionstokeep int, p_workflowid text,
    p_publishfrom timestamp, p_publishto timestamp) RETURNS int
LANGUAGE plpgsql AS $$
DECLARE
    newid int;
BEGIN
    INSERT INTO dbo.dmx_entries (portalid, author, collectionid, created, deleted, entry, entrytype, filesize, hidden,
        inheritattributes, isapproved, keywords, lastmodified, lastversionid, lockedby, lockeduntil, lockkey, md5hash,
        originalfilename, owner, permissionsonlybyadmin, remarks, state, storageproviderid, thumbnail, title, version,
        versionstokeep, workflowid, publishfrom, publishto)
    VALUES (p_portalid, p_author, COALESCE(p_collectionid, 0), COALESCE(p_created, LOCALTIMESTAMP), COALESCE(p_deleted, 0),
        p_entry, p_entrytype, COALESCE(p_filesize, 0), COALESCE(p_hidden, 0), COALESCE(p_inheritattributes, 1),
        COALESCE(p_isapproved, 1), p_keywords, LOCALTIMESTAMP, p_lastversionid, p_lockedby, p_lockeduntil, p_lockkey,
        p_md5hash, p_originalfilename, p_owner, COALESCE(p_permissionsonlybyadmin, 0), p_remarks, p_state,
        p_storageproviderid, p_thumbnail, p_title, COALESCE(p_version, 1), p_versionstokeep, p_workflowid,
        COALESCE(p_publishfrom, '1753-01-01'), COALESCE(p_publishto, '3000-01-01'))
    RETURNING entryid INTO newid;
    UPDATE dbo.dmx_entries SET lastversionid = COALESCE(lastversionid, newid) WHERE entryid = newid;
    PERFORM dbo.dmx_fn_updatepaths(p_portalid, newid);
    RETURN newid;
END $$;

CREATE FUNCTION dbo.dmx_updateentry(p_portalid int, p_author citext, p_collectionid int, p_created timestamp, p_deleted smallint,
    p_entry citext, p_entryid int, p_entrytype citext, p_filesize bigint, p_hidden smallint, p_inheritattributes smallint,
    p_isapproved smallint, p_keywords citext, p_lastversionid int, p_lockedby int, p_lockeduntil timestamp, p_lockkey uuid,
    p_md5hash text, p_originalfilename citext, p_owner int, p_permissionsonlybyadmin smallint, p_remarks citext, p_state text,
    p_storageproviderid int, p_thumbnail text, p_title citext, p_version int, p_versionstokeep int, p_workflowid text,
    p_publishfrom timestamp, p_publishto timestamp) RETURNS void
LANGUAGE plpgsql AS $$
DECLARE
    portal int;
BEGIN
    UPDATE dbo.dmx_entries SET portalid = COALESCE(p_portalid, portalid), author = p_author,
        collectionid = COALESCE(p_collectionid, 0), created = COALESCE(p_created, created), deleted = COALESCE(p_deleted, 0),
        entry = p_entry, entrytype = p_entrytype, filesize = COALESCE(p_filesize, 0), hidden = COALESCE(p_hidden, 0),
        inheritattributes = COALESCE(p_inheritattributes, 1), isapproved = COALESCE(p_isapproved, 1), keywords = p_keywords,
        lastmodified = LOCALTIMESTAMP, lastversionid = COALESCE(p_lastversionid, p_entryid), lockedby = p_lockedby,
        lockeduntil = p_lockeduntil, lockkey = p_lockkey, md5hash = p_md5hash, originalfilename = p_originalfilename,
        owner = p_owner, permissionsonlybyadmin = COALESCE(p_permissionsonlybyadmin, 0), remarks = p_remarks, state = p_state,
        storageproviderid = p_storageproviderid, thumbnail = p_thumbnail, title = p_title, version = COALESCE(p_version, 1),
        versionstokeep = p_versionstokeep, workflowid = p_workflowid,
        publishfrom = COALESCE(p_publishfrom, '1753-01-01'), publishto = COALESCE(p_publishto, '3000-01-01')
    WHERE entryid = p_entryid
    RETURNING portalid INTO portal;
    IF FOUND THEN
        PERFORM dbo.dmx_fn_updatepaths(portal, p_entryid);
    END IF;
END $$;

-- Removes one row (a version, or an entry whose binary is gone); its attributes, grants and texts go with it.
CREATE FUNCTION dbo.dmx_deleteentry(p_entryid int) RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_entries WHERE entryid = p_entryid
$$;

-- Soft delete (recycle bin) of an entry with all its versions; p_delete 0 restores it.
CREATE FUNCTION dbo.dmx_softdeleteentry(p_portalid int, p_entryid int, p_delete smallint) RETURNS void
LANGUAGE sql AS $$
    UPDATE dbo.dmx_entries SET deleted = p_delete
    WHERE portalid = p_portalid
      AND lastversionid = (SELECT COALESCE(lastversionid, entryid) FROM dbo.dmx_entries WHERE entryid = p_entryid)
$$;

CREATE FUNCTION dbo.dmx_toggledelete(p_portalid int, p_lastversionid int, p_delete smallint) RETURNS void
LANGUAGE sql AS $$
    UPDATE dbo.dmx_entries SET deleted = p_delete WHERE portalid = p_portalid AND lastversionid = p_lastversionid
$$;

-- Live rows of the portal; a page of PageSize rows from the 1-based StartRecord, or all when PageSize is 0.
CREATE FUNCTION dbo.dmx_getentriesbyportal(p_portalid int, p_includedeleted smallint, p_locale citext, p_pagesize int, p_startrecord int)
RETURNS SETOF dbo.dmx_entryrow LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_getentrieslocalized(p_locale) e
    WHERE e.portalid = p_portalid AND e.entryid = e.lastversionid AND (p_includedeleted = 1 OR e.deleted = 0)
    ORDER BY e.entryid
    OFFSET CASE WHEN p_pagesize > 0 THEN greatest(p_startrecord - 1, 0) ELSE 0 END
    LIMIT CASE WHEN p_pagesize > 0 THEN p_pagesize END
$$;

CREATE FUNCTION dbo.dmx_getentriesbyuser(p_userid int, p_includedeleted smallint, p_locale citext) RETURNS SETOF dbo.dmx_entryrow
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_getentrieslocalized(p_locale) e
    WHERE e.owner = p_userid AND e.entryid = e.lastversionid AND (p_includedeleted = 1 OR e.deleted = 0)
    ORDER BY e.entryid
$$;

CREATE FUNCTION dbo.dmx_getentriesbyportalandprovider(p_portalid int, p_providerid int) RETURNS SETOF dbo.dmx_entryrow
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_getentrieslocalized('') e WHERE e.portalid = p_portalid AND e.storageproviderid = p_providerid
    ORDER BY e.entryid
$$;

-- Rows stored under the storage key Entry (any version).
CREATE FUNCTION dbo.dmx_getentrybyentry(p_portalid int, p_entry citext) RETURNS SETOF dbo.dmx_entryrow
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_getentrieslocalized('') e WHERE e.portalid = p_portalid AND e.entry = p_entry
$$;

CREATE FUNCTION dbo.dmx_numberofcopies(p_entry citext) RETURNS int
LANGUAGE sql STABLE AS $$
    SELECT count(*)::int FROM dbo.dmx_entries WHERE entry = p_entry
$$;

-- First column: whether only administrators may change the entry's permissions.
CREATE FUNCTION dbo.dmx_isentrypermissionbyadmin(p_portalid int, p_entryid int) RETURNS TABLE (permissionsonlybyadmin smallint)
LANGUAGE sql STABLE AS $$
    SELECT e.permissionsonlybyadmin FROM dbo.dmx_entries e WHERE e.portalid = p_portalid AND e.entryid = p_entryid
$$;

-- A locale of '' names the base title; any other locale gets (or changes) its localized title.
CREATE FUNCTION dbo.dmx_renameentry(p_portalid int, p_entryid int, p_locale citext, p_newname citext) RETURNS void
LANGUAGE plpgsql AS $$
BEGIN
    IF COALESCE(p_locale, '') = '' THEN
        UPDATE dbo.dmx_entries SET title = p_newname, lastmodified = LOCALTIMESTAMP WHERE portalid = p_portalid AND entryid = p_entryid;
    ELSE
        INSERT INTO dbo.dmx_entriesml (entryid, locale, title) VALUES (p_entryid, p_locale, p_newname)
        ON CONFLICT (entryid, locale) DO UPDATE SET title = excluded.title;
        UPDATE dbo.dmx_entries SET lastmodified = LOCALTIMESTAMP WHERE portalid = p_portalid AND entryid = p_entryid;
    END IF;
END $$;

-- Moves the entry (all its versions) into another collection; the paths below it follow.
CREATE FUNCTION dbo.dmx_moveentry(p_portalid int, p_entryid int, p_newcollectionid int) RETURNS void
LANGUAGE plpgsql AS $$
DECLARE
    chain int := (SELECT COALESCE(lastversionid, entryid) FROM dbo.dmx_entries WHERE entryid = p_entryid AND portalid = p_portalid);
    r int;
BEGIN
    UPDATE dbo.dmx_entries SET collectionid = p_newcollectionid WHERE portalid = p_portalid AND lastversionid = chain;
    FOR r IN SELECT entryid FROM dbo.dmx_entries WHERE portalid = p_portalid AND lastversionid = chain LOOP
        PERFORM dbo.dmx_fn_updatepaths(p_portalid, r);
    END LOOP;
END $$;

CREATE FUNCTION dbo.dmx_moveallentries(p_portalid int, p_oldcollectionid int, p_newcollectionid int) RETURNS void
LANGUAGE plpgsql AS $$
BEGIN
    UPDATE dbo.dmx_entries SET collectionid = p_newcollectionid WHERE portalid = p_portalid AND collectionid = p_oldcollectionid;
    PERFORM dbo.dmx_fn_updatepaths(p_portalid, p_newcollectionid);
END $$;

-- 1 when EntryId is CollectionId or lies below it.
CREATE FUNCTION dbo.dmx_entryisin(p_portalid int, p_entryid int, p_collectionid int) RETURNS smallint
LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN EXISTS (SELECT 1 FROM dbo.dmx_entries e WHERE e.portalid = p_portalid AND e.entryid = p_entryid
                             AND (';' || e.path) LIKE '%;' || p_collectionid || ';%') THEN 1 ELSE 0 END::smallint
$$;

-- The first live entry whose title or original file name is the text.
CREATE FUNCTION dbo.dmx_findentry(p_portalid int, p_searchtext citext, p_locale citext) RETURNS SETOF dbo.dmx_entryrow
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_getentrieslocalized(p_locale) e
    WHERE e.portalid = p_portalid AND e.entryid = e.lastversionid AND e.deleted = 0
      AND (e.title = p_searchtext OR e.originalfilename = p_searchtext)
    ORDER BY e.entryid LIMIT 1
$$;

CREATE FUNCTION dbo.dmx_lockentry(p_portalid int, p_entryid int, p_lockeduntil timestamp, p_lockedby int, p_lockkey uuid) RETURNS void
LANGUAGE sql AS $$
    UPDATE dbo.dmx_entries SET lockeduntil = p_lockeduntil, lockedby = p_lockedby, lockkey = p_lockkey
    WHERE portalid = p_portalid AND entryid = p_entryid
$$;

-- The lock ends now: LockedUntil stays a date, as the module's own SQL reads it ("LockedUntil<GETDATE()"
-- finds the synchronised folders that are not locked).
CREATE FUNCTION dbo.dmx_unlockentry(p_portalid int, p_entryid int) RETURNS void
LANGUAGE sql AS $$
    UPDATE dbo.dmx_entries SET lockeduntil = LOCALTIMESTAMP, lockedby = NULL, lockkey = NULL WHERE portalid = p_portalid AND entryid = p_entryid
$$;

-- Everything below the collection (0: the whole portal), optionally with the collection itself and with
-- all versions; deepest first, so a subtree can be removed in order.
CREATE FUNCTION dbo.dmx_fn_branch(p_portalid int, p_collectionid int, p_allversions smallint, p_includeself smallint) RETURNS SETOF int
LANGUAGE sql STABLE AS $$
    SELECT e.entryid FROM dbo.dmx_entries e
    WHERE e.portalid = p_portalid
      AND (p_allversions = 1 OR e.entryid = e.lastversionid)
      AND (((';' || e.path) LIKE '%;' || p_collectionid || ';_%' AND e.lastversionid <> p_collectionid)
           OR (p_includeself = 1 AND e.lastversionid = p_collectionid))
$$;

CREATE FUNCTION dbo.dmx_getentrybranch(p_portalid int, p_collectionid int, p_allversions smallint, p_includeself smallint, p_locale citext)
RETURNS SETOF dbo.dmx_entryrow LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_getentrieslocalized(p_locale) e
    WHERE e.entryid IN (SELECT dbo.dmx_fn_branch(p_portalid, p_collectionid, p_allversions, p_includeself))
    ORDER BY length(e.path) DESC, e.entryid
$$;

CREATE FUNCTION dbo.dmx_deleteentrybranch(p_portalid int, p_collectionid int, p_includeself smallint) RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_entries WHERE entryid IN (SELECT dbo.dmx_fn_branch(p_portalid, p_collectionid, 1::smallint, p_includeself))
$$;

-- The portal's live, undeleted collections the user may see (UserId -10: all), top down.
CREATE FUNCTION dbo.dmx_getallportalcollections(p_portalid int, p_userid int, p_locale citext) RETURNS SETOF dbo.dmx_entryrow
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_getentrieslocalized(p_locale) e
    WHERE e.portalid = p_portalid AND e.entryid = e.lastversionid AND e.deleted = 0 AND e.iscollection = 1
      AND dbo.dmx_fn_canview(p_portalid, e.entryid, p_userid)
    ORDER BY e.path
$$;

CREATE FUNCTION dbo.dmx_getentrytitle(p_portalid int, p_entryid int, p_locale citext) RETURNS text
LANGUAGE sql STABLE AS $$
    SELECT COALESCE((SELECT e.title::text FROM dbo.dmx_fn_getentrieslocalized(p_locale) e
                     WHERE e.portalid = p_portalid AND e.entryid = p_entryid), '')
$$;

-- Live, undeleted children of a collection, folders first.
CREATE FUNCTION dbo.dmx_getcollectioncontents(p_portalid int, p_collectionid int, p_locale citext) RETURNS SETOF dbo.dmx_entryrow
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_getentrieslocalized(p_locale) e
    WHERE e.portalid = p_portalid AND e.collectionid = p_collectionid AND e.entryid = e.lastversionid AND e.deleted = 0
    ORDER BY e.iscollection DESC, e.title
$$;

CREATE FUNCTION dbo.dmx_getentrybylockkey(p_portalid int, p_lockkey uuid, p_locale citext) RETURNS SETOF dbo.dmx_entryrow
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_getentrieslocalized(p_locale) e WHERE e.portalid = p_portalid AND e.lockkey = p_lockkey
$$;

-- Live, undeleted entries the user may see, by (localized) title.
CREATE FUNCTION dbo.dmx_getentrybytitle(p_portalid int, p_userid int, p_title citext, p_locale citext) RETURNS SETOF dbo.dmx_entryrow
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_getentrieslocalized(p_locale) e
    WHERE e.portalid = p_portalid AND e.entryid = e.lastversionid AND e.deleted = 0 AND e.title = p_title
      AND dbo.dmx_fn_canview(p_portalid, e.entryid, p_userid)
    ORDER BY e.entryid
$$;

CREATE FUNCTION dbo.dmx_getentrybytitleincollection(p_portalid int, p_userid int, p_collectionid int, p_title citext, p_locale citext)
RETURNS SETOF dbo.dmx_entryrow LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_getentrieslocalized(p_locale) e
    WHERE e.portalid = p_portalid AND e.collectionid = p_collectionid AND e.entryid = e.lastversionid AND e.deleted = 0
      AND e.title = p_title AND dbo.dmx_fn_canview(p_portalid, e.entryid, p_userid)
    ORDER BY e.entryid
$$;

CREATE FUNCTION dbo.dmx_getentrybyfilename(p_portalid int, p_userid int, p_collectionid int, p_filename citext, p_locale citext)
RETURNS SETOF dbo.dmx_entryrow LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_getentrieslocalized(p_locale) e
    WHERE e.portalid = p_portalid AND e.collectionid = p_collectionid AND e.entryid = e.lastversionid AND e.deleted = 0
      AND e.originalfilename = p_filename AND dbo.dmx_fn_canview(p_portalid, e.entryid, p_userid)
    ORDER BY e.entryid
$$;

CREATE FUNCTION dbo.dmx_getentriesbyfilenameincollection(p_portalid int, p_collectionid int, p_filename citext)
RETURNS SETOF dbo.dmx_entryrow LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_getentrieslocalized('') e
    WHERE e.portalid = p_portalid AND e.collectionid = p_collectionid AND e.entryid = e.lastversionid AND e.deleted = 0
      AND e.originalfilename = p_filename
    ORDER BY e.entryid
$$;

CREATE FUNCTION dbo.dmx_getentrylocalizations(p_entryid int) RETURNS TABLE (locale citext, title citext, remarks citext)
LANGUAGE sql STABLE AS $$
    SELECT ml.locale, ml.title, ml.remarks FROM dbo.dmx_entriesml ml WHERE ml.entryid = p_entryid ORDER BY ml.locale
$$;

CREATE FUNCTION dbo.dmx_setentrylocalization(p_entryid int, p_locale citext, p_title citext, p_remarks citext) RETURNS void
LANGUAGE sql AS $$
    INSERT INTO dbo.dmx_entriesml (entryid, locale, title, remarks) VALUES (p_entryid, p_locale, p_title, p_remarks)
    ON CONFLICT (entryid, locale) DO UPDATE SET title = excluded.title, remarks = excluded.remarks
$$;

-- The newest approved version of a chain; the second also needs it to be in its publishing window.
CREATE FUNCTION dbo.dmx_getapprovedentry(p_lastversionid int, p_portalid int, p_locale citext) RETURNS SETOF dbo.dmx_entryrow
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_getentrieslocalized(p_locale) e
    WHERE e.portalid = p_portalid AND e.lastversionid = p_lastversionid AND e.isapproved = 1
    ORDER BY e.version DESC LIMIT 1
$$;

CREATE FUNCTION dbo.dmx_getpublishedandapprovedentry(p_lastversionid int, p_portalid int, p_locale citext) RETURNS SETOF dbo.dmx_entryrow
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_getentrieslocalized(p_locale) e
    WHERE e.portalid = p_portalid AND e.lastversionid = p_lastversionid AND e.isapproved = 1
      AND e.publishfrom <= LOCALTIMESTAMP AND e.publishto >= LOCALTIMESTAMP
    ORDER BY e.version DESC LIMIT 1
$$;

-- The folders from RootId (0: the top) down to the entry itself, in that order.
CREATE FUNCTION dbo.dmx_getbreadcrumbs(p_rootid int, p_entryid int, p_locale citext) RETURNS SETOF dbo.dmx_entryrow
LANGUAGE sql STABLE AS $$
    WITH ids AS (
        SELECT a.id::int AS id, a.n
        FROM dbo.dmx_entries t, unnest(string_to_array(rtrim(t.path, ';'), ';')) WITH ORDINALITY a (id, n)
        WHERE t.entryid = p_entryid),
    fromroot AS (
        SELECT id, n FROM ids WHERE id > 0 AND n >= COALESCE((SELECT n FROM ids WHERE id = p_rootid AND p_rootid > 0), 0))
    SELECT e.* FROM fromroot JOIN dbo.dmx_fn_getentrieslocalized(p_locale) e ON e.entryid = fromroot.id ORDER BY fromroot.n
$$;

CREATE FUNCTION dbo.dmx_setlastmodified(p_portalid int, p_entryid int) RETURNS void
LANGUAGE sql AS $$
    UPDATE dbo.dmx_entries SET lastmodified = LOCALTIMESTAMP WHERE portalid = p_portalid AND entryid = p_entryid
$$;

CREATE FUNCTION dbo.dmx_setlastmodified(p_portalid int, p_entryid int, p_lastmodified timestamp) RETURNS void
LANGUAGE sql AS $$
    UPDATE dbo.dmx_entries SET lastmodified = p_lastmodified WHERE portalid = p_portalid AND entryid = p_entryid
$$;

-- Repairs rows without a version chain (EntryId -1: every row of the portal).
CREATE FUNCTION dbo.dmx_setlastversionid(p_portalid int, p_entryid int) RETURNS void
LANGUAGE sql AS $$
    UPDATE dbo.dmx_entries SET lastversionid = entryid
    WHERE portalid = p_portalid AND (p_entryid = -1 OR entryid = p_entryid) AND (lastversionid IS NULL OR lastversionid <= 0)
$$;

CREATE FUNCTION dbo.dmx_updatefilesize(p_portalid int, p_entryid int, p_filesize bigint) RETURNS void
LANGUAGE sql AS $$
    UPDATE dbo.dmx_entries SET filesize = p_filesize WHERE portalid = p_portalid AND entryid = p_entryid
$$;

CREATE FUNCTION dbo.dmx_updatepaths(p_portalid int) RETURNS void
LANGUAGE sql AS $$
    SELECT dbo.dmx_fn_updatepaths(p_portalid, 0)
$$;

CREATE FUNCTION dbo.dmx_updatepaths(p_portalid int, p_entryid int) RETURNS void
LANGUAGE sql AS $$
    SELECT dbo.dmx_fn_updatepaths(p_portalid, p_entryid)
$$;

-- A folder's size is the sum of the live documents below it. PortalId -1: every portal; EntryId -1:
-- every folder.
CREATE FUNCTION dbo.dmx_resetfoldersizes(p_portalid int, p_entryid int) RETURNS void
LANGUAGE sql AS $$
    UPDATE dbo.dmx_entries c SET filesize = COALESCE((
        SELECT sum(d.filesize) FROM dbo.dmx_entries d
        WHERE d.portalid = c.portalid AND d.path LIKE c.path || '_%' AND d.entryid = d.lastversionid
          AND d.entrytype NOT LIKE 'Collection%'), 0)
    WHERE c.entrytype LIKE 'Collection%' AND (p_portalid = -1 OR c.portalid = p_portalid)
      AND (p_entryid = -1 OR c.entryid = p_entryid)
$$;

CREATE FUNCTION dbo.dmx_setentrythumbnail(p_portalid int, p_entryid int, p_thumbnail text) RETURNS void
LANGUAGE sql AS $$
    UPDATE dbo.dmx_entries SET thumbnail = p_thumbnail WHERE portalid = p_portalid AND entryid = p_entryid
$$;

-- Gives the file type ExtensionKey to the portal's documents whose file name ends in .Extension.
CREATE FUNCTION dbo.dmx_reparsedmxfiletypes(p_portalid int, p_extensionkey citext, p_extension citext) RETURNS void
LANGUAGE sql AS $$
    UPDATE dbo.dmx_entries SET entrytype = p_extensionkey
    WHERE portalid = p_portalid AND entrytype LIKE 'File%' AND COALESCE(p_extension, '') <> ''
      AND originalfilename LIKE '%.' || replace(replace(p_extension, '_', '\_'), '%', '\%')
$$;

-- The entries of a ';'-separated id list as XML fragments: <Entry ...><Permission PermissionKey="..."/></Entry>.
-- The permissions are the user's on the entry; UserId -2 asks for no check (every key granted on it), and a
-- document administrator holds every entry permission of the portal.
CREATE FUNCTION dbo.dmx_getentrylistasxml(p_entrylist citext, p_userid int) RETURNS text
LANGUAGE sql STABLE AS $$
    SELECT COALESCE(string_agg(xmlelement(name "Entry",
            xmlattributes(e.collectionid AS "CollectionId", e.deleted AS "Deleted", e.entry AS "Entry", e.entryid AS "EntryId",
                          e.entrytype AS "EntryType", e.filesize AS "FileSize", e.lastversionid AS "LastVersionId",
                          e.portalid AS "PortalId", e.owner AS "Owner", e.version AS "Version", e.isapproved AS "IsApproved",
                          CASE WHEN e.lockeduntil > LOCALTIMESTAMP THEN 1 ELSE 0 END AS "IsLocked",
                          (SELECT x.viewcontrol FROM dbo.dmx_extensions x WHERE x.portalid = e.portalid AND x.extensionkey = e.entrytype) AS "ViewControl"),
            (SELECT xmlagg(xmlelement(name "Permission", xmlattributes(k.permissionkey AS "PermissionKey")) ORDER BY k.permissionkey)
             FROM (SELECT DISTINCT pt.permissionkey FROM dbo.dmx_permissions pt
                   WHERE (dbo.dmx_fn_isdocadmin(e.portalid, p_userid) AND pt.portalid = e.portalid)
                      OR EXISTS (SELECT 1 FROM dbo.dmx_entrypermissions ep
                                 WHERE ep.entryid = e.entryid AND ep.permissionid = pt.permissionid
                                   AND (p_userid = -2 OR dbo.dmx_fn_grantapplies(ep.roleid, ep.userid, ep.expires, ep.allowaccess, p_userid)))) k)
           )::text, '' ORDER BY ids.n), '')
    FROM unnest(string_to_array(p_entrylist, ';')) WITH ORDINALITY ids (id, n)
    JOIN dbo.dmx_entries e ON e.entryid::text = trim(ids.id)
$$;
