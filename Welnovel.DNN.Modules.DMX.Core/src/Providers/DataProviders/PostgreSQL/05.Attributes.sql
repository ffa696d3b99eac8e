-- Procedures on custom attributes, their values on entries, categories and addons.

-- Attributes with their names in the locale (the ATTR set the callers fill AttributeInfo from).
CREATE FUNCTION dbo.dmx_fn_attributes(p_locale citext)
RETURNS TABLE (portalid int, addon citext, attributeid int, attributename citext, collectionid int, controltoload text,
               isprivate smallint, key citext, required smallint, resourcefile text, showinui smallint, "values" text,
               valuetype text, vieworder int)
LANGUAGE sql STABLE AS $$
    SELECT a.portalid, a.addon, a.attributeid, COALESCE(ml.attributename, a.attributename), a.collectionid, a.controltoload,
           a.isprivate, a.key, a.required, a.resourcefile, a.showinui, a."values", a.valuetype, a.vieworder
    FROM dbo.dmx_attributes a LEFT JOIN dbo.dmx_attributesml ml ON ml.attributeid = a.attributeid AND ml.locale = p_locale
$$;

-- Whether an attribute bound to a collection (-1: the whole portal) is seen in a collection: its own, or
-- one above it when the collection inherits attributes.
CREATE FUNCTION dbo.dmx_fn_attributeseen(p_collectionid int, p_attributecollectionid int) RETURNS boolean
LANGUAGE sql STABLE AS $$
    SELECT p_attributecollectionid = -1 OR p_attributecollectionid = p_collectionid
        OR EXISTS (SELECT 1 FROM dbo.dmx_entries c WHERE c.entryid = p_collectionid AND c.inheritattributes = 1
                   AND (';' || c.path) LIKE '%;' || p_attributecollectionid || ';%')
$$;

-- Whether an attribute applies to an entry type: it names no types, or the type or one of its parents.
CREATE FUNCTION dbo.dmx_fn_attributeapplies(p_attributeid int, p_entrytype citext) RETURNS boolean
LANGUAGE sql STABLE AS $$
    SELECT NOT EXISTS (SELECT 1 FROM dbo.dmx_attributeentrytypes t WHERE t.attributeid = p_attributeid)
        OR EXISTS (SELECT 1 FROM dbo.dmx_attributeentrytypes t WHERE t.attributeid = p_attributeid AND dbo.dmx_fn_typematches(p_entrytype, t.entrytype))
$$;

CREATE FUNCTION dbo.dmx_getattribute(p_attributeid int, p_locale citext)
RETURNS TABLE (portalid int, addon citext, attributeid int, attributename citext, collectionid int, controltoload text,
               isprivate smallint, key citext, required smallint, resourcefile text, showinui smallint, "values" text,
               valuetype text, vieworder int)
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_attributes(p_locale) a WHERE a.attributeid = p_attributeid
$$;

-- Returns the new AttributeId.
CREATE FUNCTION dbo.dmx_addattribute(p_portalid int, p_addon citext, p_attributename citext, p_collectionid int, p_controltoload text,
    p_isprivate smallint, p_key citext, p_required smallint, p_resourcefile text, p_showinui smallint, p_values text,
    p_valuetype text, p_vieworder int) RETURNS int
LANGUAGE sql AS $$
    INSERT INTO dbo.dmx_attributes (portalid, addon, attributename, collectionid, controltoload, isprivate, key, required,
        resourcefile, showinui, "values", valuetype, vieworder)
    VALUES (p_portalid, p_addon, p_attributename, COALESCE(p_collectionid, -1), p_controltoload, p_isprivate, p_key, p_required,
        p_resourcefile, p_showinui, p_values, p_valuetype,
        COALESCE(p_vieworder, (SELECT COALESCE(max(vieworder), 0) + 1 FROM dbo.dmx_attributes WHERE portalid = p_portalid)))
    RETURNING attributeid
$$;

CREATE FUNCTION dbo.dmx_updateattribute(p_portalid int, p_addon citext, p_attributeid int, p_attributename citext, p_collectionid int,
    p_controltoload text, p_isprivate smallint, p_key citext, p_required smallint, p_resourcefile text, p_showinui smallint,
    p_values text, p_valuetype text, p_vieworder int) RETURNS void
LANGUAGE sql AS $$
    UPDATE dbo.dmx_attributes SET portalid = p_portalid, addon = p_addon, attributename = p_attributename,
        collectionid = COALESCE(p_collectionid, -1), controltoload = p_controltoload, isprivate = p_isprivate, key = p_key,
        required = p_required, resourcefile = p_resourcefile, showinui = p_showinui, "values" = p_values,
        valuetype = p_valuetype, vieworder = COALESCE(p_vieworder, vieworder)
    WHERE attributeid = p_attributeid
$$;

CREATE FUNCTION dbo.dmx_deleteattribute(p_attributeid int) RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_attributes WHERE attributeid = p_attributeid
$$;

CREATE FUNCTION dbo.dmx_findattributebykey(p_key citext, p_portalid int, p_locale citext)
RETURNS TABLE (portalid int, addon citext, attributeid int, attributename citext, collectionid int, controltoload text,
               isprivate smallint, key citext, required smallint, resourcefile text, showinui smallint, "values" text,
               valuetype text, vieworder int)
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_attributes(p_locale) a WHERE a.portalid = p_portalid AND a.key = p_key ORDER BY a.attributeid LIMIT 1
$$;

CREATE FUNCTION dbo.dmx_getattributesbyaddon(p_addonkey citext, p_locale citext)
RETURNS TABLE (portalid int, addon citext, attributeid int, attributename citext, collectionid int, controltoload text,
               isprivate smallint, key citext, required smallint, resourcefile text, showinui smallint, "values" text,
               valuetype text, vieworder int)
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_attributes(p_locale) a WHERE a.addon = p_addonkey ORDER BY a.vieworder, a.attributeid
$$;

CREATE FUNCTION dbo.dmx_getattributesbyportal(p_portalid int, p_locale citext)
RETURNS TABLE (portalid int, addon citext, attributeid int, attributename citext, collectionid int, controltoload text,
               isprivate smallint, key citext, required smallint, resourcefile text, showinui smallint, "values" text,
               valuetype text, vieworder int)
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_attributes(p_locale) a WHERE a.portalid = p_portalid ORDER BY a.vieworder, a.attributeid
$$;

-- The attributes a collection sees (CollectionId -1: the portal-wide ones).
CREATE FUNCTION dbo.dmx_getattributes(p_portalid int, p_collectionid int, p_includeprivate smallint, p_locale citext)
RETURNS TABLE (portalid int, addon citext, attributeid int, attributename citext, collectionid int, controltoload text,
               isprivate smallint, key citext, required smallint, resourcefile text, showinui smallint, "values" text,
               valuetype text, vieworder int)
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_attributes(p_locale) a
    WHERE a.portalid = p_portalid AND (p_includeprivate = 1 OR a.isprivate = 0) AND dbo.dmx_fn_attributeseen(p_collectionid, a.collectionid)
    ORDER BY a.vieworder, a.attributeid
$$;

CREATE FUNCTION dbo.dmx_getattributesbyentrytype(p_portalid int, p_entrytype citext, p_locale citext)
RETURNS TABLE (portalid int, addon citext, attributeid int, attributename citext, collectionid int, controltoload text,
               isprivate smallint, key citext, required smallint, resourcefile text, showinui smallint, "values" text,
               valuetype text, vieworder int)
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_attributes(p_locale) a
    WHERE a.portalid = p_portalid AND dbo.dmx_fn_attributeapplies(a.attributeid, p_entrytype)
    ORDER BY a.vieworder, a.attributeid
$$;

-- Moves the attribute Displacement places up (negative) or down in the view order of its folder (each
-- folder, and the portal-wide scope, numbers its own from 0, as the attributes screen does).
CREATE FUNCTION dbo.dmx_moveattribute(p_portalid int, p_attributeid int, p_displacement int) RETURNS void
LANGUAGE plpgsql AS $$
DECLARE
    ids int[] := ARRAY(SELECT attributeid FROM dbo.dmx_attributes WHERE portalid = p_portalid
                       AND collectionid = (SELECT collectionid FROM dbo.dmx_attributes WHERE attributeid = p_attributeid) ORDER BY vieworder, attributeid);
    pos int := array_position(ids, p_attributeid);
    target int;
BEGIN
    IF pos IS NULL THEN RETURN; END IF;
    target := least(greatest(pos + p_displacement, 1), array_length(ids, 1));
    ids := array_remove(ids, p_attributeid);
    ids := ids[1:target - 1] || p_attributeid || ids[target:];
    UPDATE dbo.dmx_attributes a SET vieworder = o.n - 1 FROM unnest(ids) WITH ORDINALITY o (id, n) WHERE a.attributeid = o.id;
END $$;

CREATE FUNCTION dbo.dmx_getattributelocalizations(p_attributeid int) RETURNS TABLE (locale citext, attributename citext)
LANGUAGE sql STABLE AS $$
    SELECT ml.locale, ml.attributename FROM dbo.dmx_attributesml ml WHERE ml.attributeid = p_attributeid ORDER BY ml.locale
$$;

CREATE FUNCTION dbo.dmx_setattributelocalization(p_attributeid int, p_locale citext, p_attributename citext) RETURNS void
LANGUAGE sql AS $$
    INSERT INTO dbo.dmx_attributesml (attributeid, locale, attributename) VALUES (p_attributeid, p_locale, p_attributename)
    ON CONFLICT (attributeid, locale) DO UPDATE SET attributename = excluded.attributename
$$;

CREATE FUNCTION dbo.dmx_getattributeentrytype(p_attributeid int, p_entrytype citext) RETURNS TABLE (attributeid int, entrytype citext)
LANGUAGE sql STABLE AS $$
    SELECT t.attributeid, t.entrytype FROM dbo.dmx_attributeentrytypes t WHERE t.attributeid = p_attributeid AND t.entrytype = p_entrytype
$$;

CREATE FUNCTION dbo.dmx_addattributeentrytype(p_attributeid int, p_entrytype citext) RETURNS void
LANGUAGE sql AS $$
    INSERT INTO dbo.dmx_attributeentrytypes (attributeid, entrytype) VALUES (p_attributeid, p_entrytype) ON CONFLICT DO NOTHING
$$;

CREATE FUNCTION dbo.dmx_deleteattributeentrytype(p_attributeid int, p_entrytype citext) RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_attributeentrytypes WHERE attributeid = p_attributeid AND entrytype = p_entrytype
$$;

CREATE FUNCTION dbo.dmx_deleteattributeentrytypes(p_attributeid int) RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_attributeentrytypes WHERE attributeid = p_attributeid
$$;

CREATE FUNCTION dbo.dmx_getattributeentrytypesbyattribute(p_attributeid int) RETURNS TABLE (attributeid int, entrytype citext)
LANGUAGE sql STABLE AS $$
    SELECT t.attributeid, t.entrytype FROM dbo.dmx_attributeentrytypes t WHERE t.attributeid = p_attributeid ORDER BY t.entrytype
$$;

-- Attribute values on entries (EATTR: the value with its attribute's columns) ---------------------------

CREATE FUNCTION dbo.dmx_fn_entryattributes(p_locale citext)
RETURNS TABLE (attributeid int, entryid int, value citext, portalid int, addon citext, attributename citext, collectionid int,
               controltoload text, isprivate smallint, key citext, required smallint, resourcefile text, showinui smallint,
               "values" text, valuetype text, vieworder int)
LANGUAGE sql STABLE AS $$
    SELECT ea.attributeid, ea.entryid, ea.value, a.portalid, a.addon, a.attributename, a.collectionid, a.controltoload,
           a.isprivate, a.key, a.required, a.resourcefile, a.showinui, a."values", a.valuetype, a.vieworder
    FROM dbo.dmx_entryattributes ea JOIN dbo.dmx_fn_attributes(p_locale) a ON a.attributeid = ea.attributeid
$$;

CREATE FUNCTION dbo.dmx_getentryattribute(p_attributeid int, p_entryid int, p_locale citext)
RETURNS TABLE (attributeid int, entryid int, value citext, portalid int, addon citext, attributename citext, collectionid int,
               controltoload text, isprivate smallint, key citext, required smallint, resourcefile text, showinui smallint,
               "values" text, valuetype text, vieworder int)
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_entryattributes(p_locale) x WHERE x.attributeid = p_attributeid AND x.entryid = p_entryid
$$;

-- Adding a value that exists replaces it, and updating one that does not adds it (a rollback swaps
-- values between versions through updates).
CREATE FUNCTION dbo.dmx_addentryattribute(p_attributeid int, p_entryid int, p_value citext) RETURNS void
LANGUAGE sql AS $$
    INSERT INTO dbo.dmx_entryattributes (attributeid, entryid, value) VALUES (p_attributeid, p_entryid, p_value)
    ON CONFLICT (attributeid, entryid) DO UPDATE SET value = excluded.value
$$;

CREATE FUNCTION dbo.dmx_updateentryattribute(p_attributeid int, p_entryid int, p_value citext) RETURNS void
LANGUAGE sql AS $$
    SELECT dbo.dmx_addentryattribute(p_attributeid, p_entryid, p_value)
$$;

CREATE FUNCTION dbo.dmx_deleteentryattribute(p_attributeid int, p_entryid int) RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_entryattributes WHERE attributeid = p_attributeid AND entryid = p_entryid
$$;

CREATE FUNCTION dbo.dmx_deleteentryattributesbyentry(p_entryid int) RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_entryattributes WHERE entryid = p_entryid
$$;

CREATE FUNCTION dbo.dmx_getentryattributebyentryandkey(p_portalid int, p_entryid int, p_attributekey citext, p_locale citext)
RETURNS TABLE (attributeid int, entryid int, value citext, portalid int, addon citext, attributename citext, collectionid int,
               controltoload text, isprivate smallint, key citext, required smallint, resourcefile text, showinui smallint,
               "values" text, valuetype text, vieworder int)
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_entryattributes(p_locale) x WHERE x.portalid = p_portalid AND x.entryid = p_entryid AND x.key = p_attributekey
$$;

CREATE FUNCTION dbo.dmx_getentryattributesbyattribute(p_attributeid int, p_locale citext)
RETURNS TABLE (attributeid int, entryid int, value citext, portalid int, addon citext, attributename citext, collectionid int,
               controltoload text, isprivate smallint, key citext, required smallint, resourcefile text, showinui smallint,
               "values" text, valuetype text, vieworder int)
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_entryattributes(p_locale) x WHERE x.attributeid = p_attributeid ORDER BY x.entryid
$$;

CREATE FUNCTION dbo.dmx_getentryattributesbyentry(p_entryid int, p_locale citext)
RETURNS TABLE (attributeid int, entryid int, value citext, portalid int, addon citext, attributename citext, collectionid int,
               controltoload text, isprivate smallint, key citext, required smallint, resourcefile text, showinui smallint,
               "values" text, valuetype text, vieworder int)
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_entryattributes(p_locale) x WHERE x.entryid = p_entryid ORDER BY x.vieworder, x.attributeid
$$;

CREATE FUNCTION dbo.dmx_getentryattributesbykeyandvalue(p_portalid int, p_attributekey citext, p_attributevalue citext, p_locale citext)
RETURNS TABLE (attributeid int, entryid int, value citext, portalid int, addon citext, attributename citext, collectionid int,
               controltoload text, isprivate smallint, key citext, required smallint, resourcefile text, showinui smallint,
               "values" text, valuetype text, vieworder int)
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_entryattributes(p_locale) x
    WHERE x.portalid = p_portalid AND x.key = p_attributekey AND x.value = p_attributevalue ORDER BY x.entryid
$$;

-- Every attribute of the portal with the entry's value (NULL when it has none) and Applies: whether the
-- attribute applies to the entry type.
CREATE FUNCTION dbo.dmx_fn_attributelist(p_portalid int, p_entryid int, p_entrytype citext, p_locale citext)
RETURNS TABLE (attributeid int, entryid int, value citext, applies smallint, portalid int, addon citext, attributename citext,
               collectionid int, controltoload text, isprivate smallint, key citext, required smallint, resourcefile text,
               showinui smallint, "values" text, valuetype text, vieworder int)
LANGUAGE sql STABLE AS $$
    SELECT a.attributeid, ea.entryid, ea.value, CASE WHEN dbo.dmx_fn_attributeapplies(a.attributeid, p_entrytype) THEN 1 ELSE 0 END::smallint,
           a.portalid, a.addon, a.attributename, a.collectionid, a.controltoload, a.isprivate, a.key, a.required, a.resourcefile,
           a.showinui, a."values", a.valuetype, a.vieworder
    FROM dbo.dmx_fn_attributes(p_locale) a
    LEFT JOIN dbo.dmx_entryattributes ea ON ea.attributeid = a.attributeid AND ea.entryid = p_entryid
    WHERE a.portalid = p_portalid
$$;

CREATE FUNCTION dbo.dmx_getentryattributelistforentry(p_portalid int, p_entryid int, p_entrytype citext, p_locale citext)
RETURNS TABLE (attributeid int, entryid int, value citext, applies smallint, portalid int, addon citext, attributename citext,
               collectionid int, controltoload text, isprivate smallint, key citext, required smallint, resourcefile text,
               showinui smallint, "values" text, valuetype text, vieworder int)
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_attributelist(p_portalid, p_entryid, p_entrytype, p_locale) l ORDER BY l.vieworder, l.attributeid
$$;

CREATE FUNCTION dbo.dmx_getportalattributelistwithentrydata(p_portalid int, p_entryid int, p_entrytype citext, p_includeprivate smallint, p_locale citext)
RETURNS TABLE (attributeid int, entryid int, value citext, applies smallint, portalid int, addon citext, attributename citext,
               collectionid int, controltoload text, isprivate smallint, key citext, required smallint, resourcefile text,
               showinui smallint, "values" text, valuetype text, vieworder int)
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_attributelist(p_portalid, p_entryid, p_entrytype, p_locale) l
    WHERE p_includeprivate = 1 OR l.isprivate = 0 ORDER BY l.vieworder, l.attributeid
$$;

-- The list for an entry in a collection: only the attributes that collection sees.
CREATE FUNCTION dbo.dmx_getattributelistforentry(p_portalid int, p_collectionid int, p_entryid int, p_entrytype citext,
    p_includeprivate smallint, p_locale citext)
RETURNS TABLE (attributeid int, entryid int, value citext, applies smallint, portalid int, addon citext, attributename citext,
               collectionid int, controltoload text, isprivate smallint, key citext, required smallint, resourcefile text,
               showinui smallint, "values" text, valuetype text, vieworder int)
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_attributelist(p_portalid, p_entryid, p_entrytype, p_locale) l
    WHERE (p_includeprivate = 1 OR l.isprivate = 0) AND dbo.dmx_fn_attributeseen(p_collectionid, l.collectionid)
    ORDER BY l.vieworder, l.attributeid
$$;

-- Moves the values of entries under Path from one attribute to another (a folder stops inheriting).
CREATE FUNCTION dbo.dmx_moveentryattributes(p_path text, p_oldattributeid int, p_newattributeid int) RETURNS void
LANGUAGE sql AS $$
    INSERT INTO dbo.dmx_entryattributes (attributeid, entryid, value)
    SELECT p_newattributeid, ea.entryid, ea.value FROM dbo.dmx_entryattributes ea JOIN dbo.dmx_entries e ON e.entryid = ea.entryid
    WHERE ea.attributeid = p_oldattributeid AND e.path LIKE p_path || '%'
    ON CONFLICT (attributeid, entryid) DO UPDATE SET value = excluded.value;
    DELETE FROM dbo.dmx_entryattributes ea USING dbo.dmx_entries e
    WHERE e.entryid = ea.entryid AND ea.attributeid = p_oldattributeid AND e.path LIKE p_path || '%';
$$;

-- Categories (CAT: PortalId, CategoryId, CategoryName in the locale, ParentId, ViewOrder) -------------

CREATE FUNCTION dbo.dmx_fn_categories(p_locale citext)
RETURNS TABLE (portalid int, categoryid int, categoryname citext, parentid int, vieworder int)
LANGUAGE sql STABLE AS $$
    SELECT c.portalid, c.categoryid, COALESCE(ml.categoryname, c.categoryname), c.parentid, c.vieworder
    FROM dbo.dmx_categories c LEFT JOIN dbo.dmx_categoriesml ml ON ml.categoryid = c.categoryid AND ml.locale = p_locale
$$;

CREATE FUNCTION dbo.dmx_getcategory(p_categoryid int, p_locale citext)
RETURNS TABLE (portalid int, categoryid int, categoryname citext, parentid int, vieworder int)
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_categories(p_locale) c WHERE c.categoryid = p_categoryid
$$;

-- Returns the new CategoryId; without a view order it goes last among its siblings.
CREATE FUNCTION dbo.dmx_addcategory(p_portalid int, p_categoryname citext, p_parentid int, p_vieworder int) RETURNS int
LANGUAGE sql AS $$
    INSERT INTO dbo.dmx_categories (portalid, categoryname, parentid, vieworder)
    VALUES (p_portalid, p_categoryname, COALESCE(p_parentid, 0),
            COALESCE(p_vieworder, (SELECT COALESCE(max(vieworder), 0) + 1 FROM dbo.dmx_categories
                                   WHERE portalid = p_portalid AND parentid = COALESCE(p_parentid, 0))))
    RETURNING categoryid
$$;

CREATE FUNCTION dbo.dmx_updatecategory(p_portalid int, p_categoryid int, p_categoryname citext, p_parentid int, p_vieworder int) RETURNS void
LANGUAGE sql AS $$
    UPDATE dbo.dmx_categories SET portalid = p_portalid, categoryname = p_categoryname, parentid = COALESCE(p_parentid, 0),
        vieworder = COALESCE(p_vieworder, vieworder)
    WHERE categoryid = p_categoryid
$$;

-- Deletes the category with its subcategories; entries lose those categories.
CREATE FUNCTION dbo.dmx_deletecategory(p_categoryid int) RETURNS void
LANGUAGE sql AS $$
    WITH RECURSIVE sub (categoryid) AS (
        SELECT p_categoryid
        UNION SELECT c.categoryid FROM dbo.dmx_categories c JOIN sub ON c.parentid = sub.categoryid)
    DELETE FROM dbo.dmx_categories WHERE categoryid IN (SELECT categoryid FROM sub)
$$;

CREATE FUNCTION dbo.dmx_getcategoriesbyportal(p_portalid int, p_locale citext)
RETURNS TABLE (portalid int, categoryid int, categoryname citext, parentid int, vieworder int)
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_categories(p_locale) c WHERE c.portalid = p_portalid ORDER BY c.parentid, c.vieworder, c.categoryname
$$;

CREATE FUNCTION dbo.dmx_getcategorybyname(p_portalid int, p_name citext, p_locale citext)
RETURNS TABLE (portalid int, categoryid int, categoryname citext, parentid int, vieworder int)
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_categories(p_locale) c WHERE c.portalid = p_portalid AND c.categoryname = p_name
    ORDER BY c.categoryid LIMIT 1
$$;

CREATE FUNCTION dbo.dmx_getsubcategories(p_portalid int, p_categoryid int, p_locale citext)
RETURNS TABLE (portalid int, categoryid int, categoryname citext, parentid int, vieworder int)
LANGUAGE sql STABLE AS $$
    SELECT * FROM dbo.dmx_fn_categories(p_locale) c WHERE c.portalid = p_portalid AND c.parentid = p_categoryid
    ORDER BY c.vieworder, c.categoryname
$$;

CREATE FUNCTION dbo.dmx_getcategoriesbyentry(p_portalid int, p_entryid int, p_locale citext)
RETURNS TABLE (portalid int, categoryid int, categoryname citext, parentid int, vieworder int)
LANGUAGE sql STABLE AS $$
    SELECT c.* FROM dbo.dmx_fn_categories(p_locale) c JOIN dbo.dmx_entrycategories ec ON ec.categoryid = c.categoryid
    WHERE c.portalid = p_portalid AND ec.entryid = p_entryid ORDER BY c.vieworder, c.categoryname
$$;

-- Every category of the portal, Selected 1 where the entry has it.
CREATE FUNCTION dbo.dmx_getcategories(p_portalid int, p_entryid int, p_locale citext)
RETURNS TABLE (portalid int, categoryid int, categoryname citext, parentid int, vieworder int, selected int)
LANGUAGE sql STABLE AS $$
    SELECT c.*, CASE WHEN EXISTS (SELECT 1 FROM dbo.dmx_entrycategories ec WHERE ec.entryid = p_entryid AND ec.categoryid = c.categoryid)
                     THEN 1 ELSE 0 END
    FROM dbo.dmx_fn_categories(p_locale) c WHERE c.portalid = p_portalid ORDER BY c.parentid, c.vieworder, c.categoryname
$$;

CREATE FUNCTION dbo.dmx_numberofcategories(p_portalid int) RETURNS int
LANGUAGE sql STABLE AS $$
    SELECT count(*)::int FROM dbo.dmx_categories WHERE portalid = p_portalid
$$;

CREATE FUNCTION dbo.dmx_getcategorylocalizations(p_categoryid int) RETURNS TABLE (locale citext, categoryname citext)
LANGUAGE sql STABLE AS $$
    SELECT ml.locale, ml.categoryname FROM dbo.dmx_categoriesml ml WHERE ml.categoryid = p_categoryid ORDER BY ml.locale
$$;

CREATE FUNCTION dbo.dmx_setcategorylocalization(p_categoryid int, p_locale citext, p_categoryname citext) RETURNS void
LANGUAGE sql AS $$
    INSERT INTO dbo.dmx_categoriesml (categoryid, locale, categoryname) VALUES (p_categoryid, p_locale, p_categoryname)
    ON CONFLICT (categoryid, locale) DO UPDATE SET categoryname = excluded.categoryname
$$;

-- Numbers the view order of a category's children 1, 2, 3 ... in their present order.
CREATE FUNCTION dbo.dmx_resortcategories(p_portalid int, p_parentcategoryid int) RETURNS void
LANGUAGE sql AS $$
    UPDATE dbo.dmx_categories c SET vieworder = o.n
    FROM (SELECT categoryid, row_number() OVER (ORDER BY vieworder, categoryname, categoryid) AS n
          FROM dbo.dmx_categories WHERE portalid = p_portalid AND parentid = p_parentcategoryid) o
    WHERE c.categoryid = o.categoryid
$$;

-- The category tree below ParentId as one XML document:
-- <Categories PortalId ParentId><Category CategoryId CategoryName ParentId ViewOrder>...</Category></Categories>.
CREATE FUNCTION dbo.dmx_fn_categorytree(p_portalid int, p_parentid int, p_locale citext) RETURNS xml
LANGUAGE plpgsql STABLE AS $$
BEGIN
    RETURN (SELECT xmlagg(xmlelement(name "Category",
                xmlattributes(c.categoryid AS "CategoryId", c.categoryname AS "CategoryName", c.parentid AS "ParentId", c.vieworder AS "ViewOrder"),
                dbo.dmx_fn_categorytree(p_portalid, c.categoryid, p_locale)) ORDER BY c.vieworder, c.categoryname)
            FROM dbo.dmx_fn_categories(p_locale) c WHERE c.portalid = p_portalid AND c.parentid = p_parentid AND c.categoryid <> p_parentid);
END $$;

CREATE FUNCTION dbo.dmx_getcategorytreeasxml(p_portalid int, p_parentid int, p_locale citext) RETURNS text
LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "Categories", xmlattributes(p_portalid AS "PortalId", p_parentid AS "ParentId"),
                      dbo.dmx_fn_categorytree(p_portalid, p_parentid, p_locale))::text
$$;

-- Gives the entry one more category.
CREATE FUNCTION dbo.dmx_setentrycategory(p_entryid int, p_categoryid int) RETURNS void
LANGUAGE sql AS $$
    INSERT INTO dbo.dmx_entrycategories (entryid, categoryid) VALUES (p_entryid, p_categoryid) ON CONFLICT DO NOTHING
$$;

CREATE FUNCTION dbo.dmx_getentrycategoriesbycategory(p_categoryid int) RETURNS TABLE (categoryid int, entryid int)
LANGUAGE sql STABLE AS $$
    SELECT ec.categoryid, ec.entryid FROM dbo.dmx_entrycategories ec WHERE ec.categoryid = p_categoryid ORDER BY ec.entryid
$$;

CREATE FUNCTION dbo.dmx_getentrycategoriesbyentry(p_entryid int) RETURNS TABLE (categoryid int, entryid int)
LANGUAGE sql STABLE AS $$
    SELECT ec.categoryid, ec.entryid FROM dbo.dmx_entrycategories ec WHERE ec.entryid = p_entryid ORDER BY ec.categoryid
$$;

-- Addons ---------------------------------------------------------------------------------------------

CREATE FUNCTION dbo.dmx_getaddon(p_addonkey citext)
RETURNS TABLE (addonkey citext, availability text, controller text, description text, features int, installed timestamp, name text)
LANGUAGE sql STABLE AS $$
    SELECT a.addonkey, a.availability, a.controller, a.description, a.features, a.installed, a.name FROM dbo.dmx_addons a WHERE a.addonkey = p_addonkey
$$;

CREATE FUNCTION dbo.dmx_addaddon(p_addonkey citext, p_availability text, p_controller text, p_description text, p_features int,
    p_installed timestamp, p_name text) RETURNS void
LANGUAGE sql AS $$
    INSERT INTO dbo.dmx_addons (addonkey, availability, controller, description, features, installed, name)
    VALUES (p_addonkey, p_availability, p_controller, p_description, p_features, p_installed, p_name)
$$;

CREATE FUNCTION dbo.dmx_updateaddon(p_addonkey citext, p_availability text, p_controller text, p_description text, p_features int,
    p_installed timestamp, p_name text) RETURNS void
LANGUAGE sql AS $$
    UPDATE dbo.dmx_addons SET availability = p_availability, controller = p_controller, description = p_description,
        features = p_features, installed = p_installed, name = p_name
    WHERE addonkey = p_addonkey
$$;

CREATE FUNCTION dbo.dmx_deleteaddon(p_addonkey citext) RETURNS void
LANGUAGE sql AS $$
    DELETE FROM dbo.dmx_addons WHERE addonkey = p_addonkey
$$;

-- Addons whose Features bit mask has the feature's bits.
CREATE FUNCTION dbo.dmx_getaddonswithfeature(p_feature int)
RETURNS TABLE (addonkey citext, availability text, controller text, description text, features int, installed timestamp, name text)
LANGUAGE sql STABLE AS $$
    SELECT a.addonkey, a.availability, a.controller, a.description, a.features, a.installed, a.name FROM dbo.dmx_addons a
    WHERE COALESCE(a.features, 0) & p_feature = p_feature AND p_feature <> 0 ORDER BY a.addonkey
$$;
