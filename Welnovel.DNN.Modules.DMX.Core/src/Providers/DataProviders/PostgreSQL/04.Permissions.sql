-- Procedures on permission types and grants: entry permissions, application permissions (WEBDAV,
-- DOCADMIN), and who may grant which permission type. A grant applies as dmx_fn_grantapplies says.

-- The permission set (PERM) the callers fill PermissionInfo from.
CREATE FUNCTION dbo.dmx_getpermission(p_permissionid int)
RETURNS TABLE (portalid int, addon citext, permissionid int, permissionkey citext, resourcefile text)
LANGUAGE sql STABLE AS $$
    SELECT p.portalid, p.addon, p.permissionid, p.permissionkey, p.resourcefile FROM dbo.dmx_permissions p WHERE p.permissionid = p_permissionid
$$;

-- The portal's permission type of that key, else the application-wide one.
CREATE FUNCTION dbo.dmx_getpermissionbykey(p_permissionkey citext, p_portalid int)
RETURNS TABLE (portalid int, addon citext, permissionid int, permissionkey citext, resourcefile text)
LANGUAGE sql STABLE AS $$
    SELECT p.portalid, p.addon, p.permissionid, p.permissionkey, p.resourcefile FROM dbo.dmx_permissions p
    WHERE p.permissionkey = p_permissionkey AND (p.portalid = p_portalid OR p.portalid IS NULL)
    ORDER BY p.portalid NULLS LAST LIMIT 1
$$;

-- PortalId NULL (from -1) makes an application-wide permission type. Returns the new PermissionId.
CREATE FUNCTION dbo.dmx_addpermission(p_portalid int, p_addon citext, p_permissionkey citext, p_resourcefile text) RETURNS int
LANGUAGE sql AS $$
    INSERT INTO dbo.dmx_permissions (portalid, addon, permissionkey, resourcefile)
    VALUES (p_portalid, p_addon, p_permissionkey, p_resourcefile) RETURNING permissionid
$$;

CREATE FUNCTION dbo.dmx_updatepermission(p_portalid int, p_addon citext, p_permissionid int, p_permissionkey citext, p_resourcefile text) RETURNS void
LANGUAGE sql AS $$
    UPDATE dbo.dmx_permissions SET portalid = p_portalid, addon = p_addon, permissionkey = p_permissionkey, resourcefile = p_resourcefile
    WHERE permissionid = p_permissionid
$$;

CREATE FUNCTION dbo.dmx_deletepermission(p_permissionid int) RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_permissions WHERE permissionid = p_permissionid
$$;

-- Whether the user may grant a permission type: a document administrator, or a PermissionPermission
-- row that applies to the user.
CREATE FUNCTION dbo.dmx_fn_mayedit(p_portalid int, p_permissionid int, p_userid int) RETURNS smallint
LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN dbo.dmx_fn_isdocadmin(p_portalid, p_userid)
                  OR EXISTS (SELECT 1 FROM dbo.dmx_permissionpermissions pp
                             WHERE pp.portalid = p_portalid AND pp.permissionid = p_permissionid
                               AND dbo.dmx_fn_grantapplies(pp.roleid, pp.userid, pp.expires, pp.allowaccess, p_userid))
           THEN 1 ELSE 0 END::smallint
$$;

-- The portal's permission types (PortalId -1: the application-wide ones), with IsAllowedToEdit for the user.
CREATE FUNCTION dbo.dmx_getpermissionsbyportal(p_portalid int, p_userid int)
RETURNS TABLE (portalid int, addon citext, permissionid int, permissionkey citext, resourcefile text, isallowedtoedit smallint)
LANGUAGE sql STABLE AS $$
    SELECT p.portalid, p.addon, p.permissionid, p.permissionkey, p.resourcefile, dbo.dmx_fn_mayedit(p_portalid, p.permissionid, p_userid)
    FROM dbo.dmx_permissions p
    WHERE p.portalid = p_portalid OR (p_portalid = -1 AND p.portalid IS NULL)
    ORDER BY p.permissionid
$$;

-- The portal's permission types that apply to an entry type (PermissionEntrytypes of the type or a parent type).
CREATE FUNCTION dbo.dmx_getpermissionsforentrytype(p_portalid int, p_entrytype citext, p_userid int)
RETURNS TABLE (portalid int, addon citext, permissionid int, permissionkey citext, resourcefile text, isallowedtoedit smallint)
LANGUAGE sql STABLE AS $$
    SELECT p.portalid, p.addon, p.permissionid, p.permissionkey, p.resourcefile, dbo.dmx_fn_mayedit(p_portalid, p.permissionid, p_userid)
    FROM dbo.dmx_permissions p
    WHERE p.portalid = p_portalid
      AND EXISTS (SELECT 1 FROM dbo.dmx_permissionentrytypes pe
                  WHERE pe.permissionid = p.permissionid AND dbo.dmx_fn_typematches(p_entrytype, pe.entrytype))
    ORDER BY p.permissionid
$$;

CREATE FUNCTION dbo.dmx_getpermissionentrytype(p_entrytype citext, p_permissionid int) RETURNS TABLE (entrytype citext, permissionid int)
LANGUAGE sql STABLE AS $$
    SELECT pe.entrytype, pe.permissionid FROM dbo.dmx_permissionentrytypes pe WHERE pe.entrytype = p_entrytype AND pe.permissionid = p_permissionid
$$;

CREATE FUNCTION dbo.dmx_addpermissionentrytype(p_entrytype citext, p_permissionid int) RETURNS void
LANGUAGE sql AS $$
    INSERT INTO dbo.dmx_permissionentrytypes (entrytype, permissionid) VALUES (p_entrytype, p_permissionid) ON CONFLICT DO NOTHING
$$;

CREATE FUNCTION dbo.dmx_deletepermissionentrytype(p_entrytype citext, p_permissionid int) RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_permissionentrytypes WHERE entrytype = p_entrytype AND permissionid = p_permissionid
$$;

CREATE FUNCTION dbo.dmx_getpermissionentrytypesbypermission(p_permissionid int) RETURNS TABLE (entrytype citext, permissionid int)
LANGUAGE sql STABLE AS $$
    SELECT pe.entrytype, pe.permissionid FROM dbo.dmx_permissionentrytypes pe WHERE pe.permissionid = p_permissionid ORDER BY pe.entrytype
$$;

-- Entry grants ------------------------------------------------------------------------------------

CREATE FUNCTION dbo.dmx_addentrypermission(p_portalid int, p_allowaccess smallint, p_entryid int, p_expires timestamp,
    p_permissionid int, p_roleid int, p_userid int) RETURNS void
LANGUAGE sql AS $$
    INSERT INTO dbo.dmx_entrypermissions (portalid, allowaccess, entryid, expires, permissionid, roleid, userid)
    VALUES (p_portalid, p_allowaccess, p_entryid, p_expires, p_permissionid, p_roleid, p_userid)
    ON CONFLICT (entryid, permissionid, roleid, userid) DO UPDATE SET allowaccess = excluded.allowaccess, expires = excluded.expires
$$;

CREATE FUNCTION dbo.dmx_deleteentrypermission(p_entryid int, p_permissionid int, p_roleid int, p_userid int) RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_entrypermissions WHERE entryid = p_entryid AND permissionid = p_permissionid AND roleid = p_roleid AND userid = p_userid
$$;

CREATE FUNCTION dbo.dmx_clearentrypermissions(p_portalid int, p_entryid int) RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_entrypermissions WHERE entryid = p_entryid
$$;

-- Replaces the entry's grants with the rows given (the table-valued parameter, as a jsonb array of
-- {AllowAccess, Expires, PermissionId, RoleId, UserId}).
CREATE FUNCTION dbo.dmx_setentrypermissions(p_portalid int, p_entryid int, p_permissions jsonb) RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_entrypermissions WHERE entryid = p_entryid;
    INSERT INTO dbo.dmx_entrypermissions (portalid, allowaccess, entryid, expires, permissionid, roleid, userid)
    SELECT DISTINCT ON (r."PermissionId", r."RoleId", r."UserId")
           p_portalid, COALESCE(r."AllowAccess", 1), p_entryid, r."Expires", r."PermissionId", r."RoleId", r."UserId"
    FROM jsonb_to_recordset(COALESCE(p_permissions, '[]')) r ("AllowAccess" smallint, "Expires" timestamp, "PermissionId" int, "RoleId" int, "UserId" int)
$$;

-- The entry's grants with their permission type and the user's and role's names (EPERM).
CREATE FUNCTION dbo.dmx_getentrypermissionsbyentry(p_entryid int)
RETURNS TABLE (allowaccess smallint, entryid int, expires timestamp, permissionid int, portalid int, roleid int, userid int,
               addon citext, permissionkey citext, resourcefile text, username citext, displayname text, rolename citext)
LANGUAGE sql STABLE AS $$
    SELECT ep.allowaccess, ep.entryid, ep.expires, ep.permissionid, ep.portalid, ep.roleid, ep.userid,
           pt.addon, pt.permissionkey, pt.resourcefile, u.username::citext, u.displayname::text, r.rolename::citext
    FROM dbo.dmx_entrypermissions ep
    JOIN dbo.dmx_permissions pt ON pt.permissionid = ep.permissionid
    LEFT JOIN dbo.users u ON u.userid = ep.userid
    LEFT JOIN dbo.roles r ON r.roleid = ep.roleid
    WHERE ep.entryid = p_entryid
    ORDER BY ep.permissionid, ep.roleid, ep.userid
$$;

-- A row when the user holds the permission on the entry (existence is all the caller reads).
CREATE FUNCTION dbo.dmx_getspecificentrypermission(p_portalid int, p_entryid int, p_permissionkey citext, p_userid int)
RETURNS TABLE (permissionkey citext)
LANGUAGE sql STABLE AS $$
    SELECT p_permissionkey WHERE dbo.dmx_fn_hasentrypermission(p_entryid, p_permissionkey, p_userid)
$$;

-- The permission types the user holds on the entry; a document administrator holds all that apply to its type.
CREATE FUNCTION dbo.dmx_fn_userentrypermissions(p_portalid int, p_entryid int, p_userid int) RETURNS SETOF int
LANGUAGE sql STABLE AS $$
    SELECT ep.permissionid FROM dbo.dmx_entrypermissions ep
    WHERE ep.entryid = p_entryid AND dbo.dmx_fn_grantapplies(ep.roleid, ep.userid, ep.expires, ep.allowaccess, p_userid)
    UNION
    SELECT p.permissionid FROM dbo.dmx_permissions p JOIN dbo.dmx_entries e ON e.entryid = p_entryid
    WHERE p.portalid = p_portalid AND dbo.dmx_fn_isdocadmin(p_portalid, p_userid)
      AND EXISTS (SELECT 1 FROM dbo.dmx_permissionentrytypes pe
                  WHERE pe.permissionid = p.permissionid AND dbo.dmx_fn_typematches(e.entrytype, pe.entrytype))
$$;

CREATE FUNCTION dbo.dmx_getentrypermissionsforuser(p_portalid int, p_entryid int, p_userid int)
RETURNS TABLE (permissionkey citext, portalid int, addon citext, permissionid int, resourcefile text)
LANGUAGE sql STABLE AS $$
    SELECT p.permissionkey, p.portalid, p.addon, p.permissionid, p.resourcefile FROM dbo.dmx_permissions p
    WHERE p.permissionid IN (SELECT dbo.dmx_fn_userentrypermissions(p_portalid, p_entryid, p_userid))
    ORDER BY p.permissionid
$$;

CREATE FUNCTION dbo.dmx_getuserpermissions(p_entryid int, p_portalid int, p_userid int) RETURNS TABLE (permissionkey citext)
LANGUAGE sql STABLE AS $$
    SELECT DISTINCT p.permissionkey FROM dbo.dmx_permissions p
    WHERE p.permissionid IN (SELECT dbo.dmx_fn_userentrypermissions(p_portalid, p_entryid, p_userid))
    ORDER BY p.permissionkey
$$;

-- Copies grants from a parent to an entry, keeping the permission types that apply to the entry's type.
CREATE FUNCTION dbo.dmx_fn_copypermissions(p_portalid int, p_fromid int, p_toid int) RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_entrypermissions WHERE entryid = p_toid;
    INSERT INTO dbo.dmx_entrypermissions (portalid, allowaccess, entryid, expires, permissionid, roleid, userid)
    SELECT p_portalid, ep.allowaccess, p_toid, ep.expires, ep.permissionid, ep.roleid, ep.userid
    FROM dbo.dmx_entrypermissions ep JOIN dbo.dmx_entries t ON t.entryid = p_toid
    WHERE ep.entryid = p_fromid
      AND EXISTS (SELECT 1 FROM dbo.dmx_permissionentrytypes pe
                  WHERE pe.permissionid = ep.permissionid AND dbo.dmx_fn_typematches(t.entrytype, pe.entrytype))
$$;

-- Gives the entry its parent's grants again; under the root: VIEW, EDIT and ADD for the portal's
-- administrators, as the root collection has them.
CREATE FUNCTION dbo.dmx_resetpermissions(p_portalid int, p_entryid int) RETURNS void
LANGUAGE plpgsql AS $$
DECLARE
    parent int := (SELECT collectionid FROM dbo.dmx_entries WHERE entryid = p_entryid AND portalid = p_portalid);
BEGIN
    IF parent > 0 THEN
        PERFORM dbo.dmx_fn_copypermissions(p_portalid, parent, p_entryid);
    ELSIF parent = 0 THEN
        DELETE FROM dbo.dmx_entrypermissions WHERE entryid = p_entryid;
        INSERT INTO dbo.dmx_entrypermissions (portalid, allowaccess, entryid, expires, permissionid, roleid, userid)
        SELECT p_portalid, 1, p_entryid, NULL, pt.permissionid, po.administratorroleid, -10
        FROM dbo.dmx_permissions pt JOIN dbo.portals po ON po.portalid = p_portalid
        WHERE pt.portalid = p_portalid AND pt.permissionkey IN ('VIEW', 'EDIT', 'ADD') AND po.administratorroleid IS NOT NULL;
    END IF;
END $$;

-- Gives every entry below the collection the collection's grants (for the types that apply to each),
-- where the user (UserId -10: anyone) may edit that entry.
CREATE FUNCTION dbo.dmx_unifypermissions(p_portalid int, p_entryid int, p_userid int) RETURNS void
LANGUAGE plpgsql AS $$
DECLARE
    child int;
BEGIN
    FOR child IN SELECT dbo.dmx_fn_branch(p_portalid, p_entryid, 0::smallint, 0::smallint) LOOP
        IF p_userid = -10 OR dbo.dmx_fn_isdocadmin(p_portalid, p_userid) OR dbo.dmx_fn_hasentrypermission(child, 'EDIT', p_userid) THEN
            PERFORM dbo.dmx_fn_copypermissions(p_portalid, p_entryid, child);
        END IF;
    END LOOP;
END $$;

-- Scheduled clean-up of a portal's grants: expired grants and grants of permission types of another portal.
CREATE FUNCTION dbo.dmx_entrypermissionmaintenance(p_portalid int) RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_entrypermissions ep
    WHERE ep.entryid IN (SELECT entryid FROM dbo.dmx_entries WHERE portalid = p_portalid)
      AND (ep.expires < LOCALTIMESTAMP
           OR NOT EXISTS (SELECT 1 FROM dbo.dmx_permissions pt WHERE pt.permissionid = ep.permissionid AND pt.portalid = p_portalid))
$$;

-- Grants of roles or users that no longer exist.
CREATE FUNCTION dbo.dmx_removedeadpermissions() RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_entrypermissions x
    WHERE (x.roleid >= 0 AND NOT EXISTS (SELECT 1 FROM dbo.roles r WHERE r.roleid = x.roleid))
       OR (x.userid >= 0 AND NOT EXISTS (SELECT 1 FROM dbo.users u WHERE u.userid = x.userid));
    DELETE FROM dbo.dmx_applicationpermissions x
    WHERE (x.roleid >= 0 AND NOT EXISTS (SELECT 1 FROM dbo.roles r WHERE r.roleid = x.roleid))
       OR (x.userid >= 0 AND NOT EXISTS (SELECT 1 FROM dbo.users u WHERE u.userid = x.userid));
    DELETE FROM dbo.dmx_permissionpermissions x
    WHERE (x.roleid >= 0 AND NOT EXISTS (SELECT 1 FROM dbo.roles r WHERE r.roleid = x.roleid))
       OR (x.userid >= 0 AND NOT EXISTS (SELECT 1 FROM dbo.users u WHERE u.userid = x.userid));
$$;

-- Application permissions ------------------------------------------------------------------------

CREATE FUNCTION dbo.dmx_getapplicationpermissions(p_portalid int)
RETURNS TABLE (portalid int, allowaccess smallint, expires timestamp, permissionid int, roleid int, userid int)
LANGUAGE sql STABLE AS $$
    SELECT a.portalid, a.allowaccess, a.expires, a.permissionid, a.roleid, a.userid FROM dbo.dmx_applicationpermissions a
    WHERE a.portalid = p_portalid ORDER BY a.permissionid, a.roleid, a.userid
$$;

CREATE FUNCTION dbo.dmx_getapplicationpermissionsforuser(p_portalid int, p_userid int) RETURNS TABLE (permissionkey citext)
LANGUAGE sql STABLE AS $$
    SELECT DISTINCT pt.permissionkey FROM dbo.dmx_applicationpermissions a JOIN dbo.dmx_permissions pt ON pt.permissionid = a.permissionid
    WHERE a.portalid = p_portalid AND dbo.dmx_fn_grantapplies(a.roleid, a.userid, a.expires, a.allowaccess, p_userid)
$$;

CREATE FUNCTION dbo.dmx_setapplicationpermission(p_portalid int, p_allowaccess smallint, p_expires timestamp, p_permissionid int,
    p_roleid int, p_userid int) RETURNS void
LANGUAGE sql AS $$
    INSERT INTO dbo.dmx_applicationpermissions (portalid, allowaccess, expires, permissionid, roleid, userid)
    VALUES (p_portalid, p_allowaccess, p_expires, p_permissionid, p_roleid, p_userid)
    ON CONFLICT (portalid, permissionid, roleid, userid) DO UPDATE SET allowaccess = excluded.allowaccess, expires = excluded.expires
$$;

CREATE FUNCTION dbo.dmx_deleteapplicationpermissions(p_portalid int) RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_applicationpermissions WHERE portalid = p_portalid
$$;

-- Who may grant which permission type --------------------------------------------------------------

CREATE FUNCTION dbo.dmx_getpermissionpermissions(p_portalid int)
RETURNS TABLE (portalid int, allowaccess smallint, expires timestamp, permissionid int, roleid int, userid int,
               addon citext, permissionkey citext, resourcefile text, username citext, displayname text, rolename citext)
LANGUAGE sql STABLE AS $$
    SELECT pp.portalid, pp.allowaccess, pp.expires, pp.permissionid, pp.roleid, pp.userid, pt.addon, pt.permissionkey,
           pt.resourcefile, u.username::citext, u.displayname::text, r.rolename::citext
    FROM dbo.dmx_permissionpermissions pp
    JOIN dbo.dmx_permissions pt ON pt.permissionid = pp.permissionid
    LEFT JOIN dbo.users u ON u.userid = pp.userid
    LEFT JOIN dbo.roles r ON r.roleid = pp.roleid
    WHERE pp.portalid = p_portalid
    ORDER BY pp.permissionid, pp.roleid, pp.userid
$$;

CREATE FUNCTION dbo.dmx_setpermissionpermission(p_portalid int, p_allowaccess smallint, p_expires timestamp, p_permissionid int,
    p_roleid int, p_userid int) RETURNS void
LANGUAGE sql AS $$
    INSERT INTO dbo.dmx_permissionpermissions (portalid, allowaccess, expires, permissionid, roleid, userid)
    VALUES (p_portalid, p_allowaccess, p_expires, p_permissionid, p_roleid, p_userid)
    ON CONFLICT (portalid, permissionid, roleid, userid) DO UPDATE SET allowaccess = excluded.allowaccess, expires = excluded.expires
$$;

CREATE FUNCTION dbo.dmx_deletepermissionpermissions(p_portalid int) RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_permissionpermissions WHERE portalid = p_portalid
$$;

-- The role-only forms (a role row of the permission type's own portal; -1 for an application permission).
CREATE FUNCTION dbo.dmx_getpermissionpermission(p_permissionid int, p_roleid int)
RETURNS TABLE (portalid int, allowaccess smallint, expires timestamp, permissionid int, roleid int, userid int,
               addon citext, permissionkey citext, resourcefile text, username citext, displayname text, rolename citext)
LANGUAGE sql STABLE AS $$
    SELECT pp.* FROM dbo.dmx_permissions pt, dbo.dmx_getpermissionpermissions(COALESCE(pt.portalid, -1)) pp
    WHERE pt.permissionid = p_permissionid AND pp.permissionid = p_permissionid AND pp.roleid = p_roleid
$$;

CREATE FUNCTION dbo.dmx_addpermissionpermission(p_permissionid int, p_roleid int) RETURNS void
LANGUAGE sql AS $$
    SELECT dbo.dmx_setpermissionpermission(COALESCE(pt.portalid, -1), 1::smallint, NULL, p_permissionid, p_roleid, -10)
    FROM dbo.dmx_permissions pt WHERE pt.permissionid = p_permissionid
$$;

CREATE FUNCTION dbo.dmx_deletepermissionpermission(p_permissionid int, p_roleid int) RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_permissionpermissions WHERE permissionid = p_permissionid AND roleid = p_roleid
$$;

-- DNN users and roles -------------------------------------------------------------------------------

-- Named without the module's prefix, as the code calls it; a number the caller turns into a Boolean.
CREATE FUNCTION dbo.issuperuser(p_userid int) RETURNS smallint
LANGUAGE sql STABLE AS $$
    SELECT COALESCE((SELECT u.issuperuser::int FROM dbo.users u WHERE u.userid = p_userid), 0)::smallint
$$;

CREATE FUNCTION dbo.dmx_getusersbyroleid(p_roleid int) RETURNS TABLE (userid int)
LANGUAGE sql STABLE AS $$
    SELECT DISTINCT ur.userid FROM dbo.userroles ur
    WHERE ur.roleid = p_roleid
      AND (ur.effectivedate IS NULL OR ur.effectivedate <= LOCALTIMESTAMP) AND (ur.expirydate IS NULL OR ur.expirydate > LOCALTIMESTAMP)
    ORDER BY ur.userid
$$;

-- The user's current roles in the portal that are named (by id or name) in the ';'-wrapped list.
CREATE FUNCTION dbo.dmx_getuserroles(p_portalid int, p_userid int, p_roles citext) RETURNS TABLE (roleid int, rolename citext)
LANGUAGE sql STABLE AS $$
    SELECT r.roleid, r.rolename::citext FROM dbo.roles r
    WHERE r.portalid = p_portalid AND r.roleid IN (SELECT dbo.dmx_fn_userroles(p_userid))
      AND (p_roles LIKE '%;' || r.roleid || ';%' OR p_roles LIKE '%;' || r.rolename || ';%')
    ORDER BY r.roleid
$$;
