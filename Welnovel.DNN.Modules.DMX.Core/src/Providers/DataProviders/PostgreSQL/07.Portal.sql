-- The rows a portal needs before the module runs in it: its entry permission types and the entry types
-- each applies to, its entry types, content providers and commands (extensions), and a log type for
-- every action the module logs.
-- Admin/Scripts/PreparePortal.resources calls it on the module's first use in a portal; because the
-- script runner reaches the database only through System.Data.SqlClient (SQL Server), every portal also
-- gets it here: those present now, and new ones as DNN adds them. Adds only what is missing; run again
-- when the portal names its administrator role.
CREATE FUNCTION dbo.dmx_prepareportal(p_portalid int) RETURNS void
LANGUAGE sql AS $$
    INSERT INTO dbo.dmx_addons (addonkey, availability, description, features, installed, name)
    SELECT 'Core', 'All', 'DMX', 0, LOCALTIMESTAMP, 'Core'
    ON CONFLICT DO NOTHING;

    INSERT INTO dbo.dmx_permissions (portalid, addon, permissionkey, resourcefile)
    SELECT p_portalid, 'Core', k, 'DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources'
    FROM unnest(ARRAY['VIEW', 'EDIT', 'ADD', 'APPROVE']) k
    WHERE NOT EXISTS (SELECT 1 FROM dbo.dmx_permissions p WHERE p.portalid = p_portalid AND p.permissionkey = k);

    -- Folders take every entry permission; documents and links have no ADD.
    INSERT INTO dbo.dmx_permissionentrytypes (entrytype, permissionid)
    SELECT t.entrytype, p.permissionid
    FROM (VALUES ('Collection', 'VIEW'), ('Collection', 'EDIT'), ('Collection', 'ADD'), ('Collection', 'APPROVE'),
                 ('File', 'VIEW'), ('File', 'EDIT'), ('File', 'APPROVE'),
                 ('Hyperlink', 'VIEW'), ('Hyperlink', 'EDIT'), ('Hyperlink', 'APPROVE')) t (entrytype, permissionkey)
    JOIN dbo.dmx_permissions p ON p.portalid = p_portalid AND p.permissionkey = t.permissionkey
    ON CONFLICT DO NOTHING;

    -- The entry types the code names; a file type lists its file name extensions in Custom.
    INSERT INTO dbo.dmx_extensions (portalid, accessrights, addon, controltoload, custom, extensionkey, isprivate, mimetype,
                                    resourcefile, viewbydefault)
    SELECT p_portalid, '-1;', 'Core', '{defaultview}', x.custom, x.extensionkey, 0, x.mimetype,
           'DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources', x.viewbydefault
    FROM (VALUES ('Collection', NULL, NULL, 0), ('Collection.SyncFolder', NULL, NULL, 0), ('Hyperlink', NULL, NULL, 0),
                 ('File', NULL, 'application/octet-stream', 0), ('File.Unknown', NULL, 'application/octet-stream', 0),
                 ('File.Jpg', 'jpg;jpeg', 'image/jpeg', 1), ('File.Png', 'png', 'image/png', 1), ('File.Gif', 'gif', 'image/gif', 1),
                 ('File.Tiff', 'tif;tiff', 'image/tiff', 0), ('File.Pdf', 'pdf', 'application/pdf', 1),
                 ('File.Zip', 'zip', 'application/zip', 0)) x (extensionkey, custom, mimetype, viewbydefault)
    WHERE NOT EXISTS (SELECT 1 FROM dbo.dmx_extensions e WHERE e.portalid = p_portalid AND e.extensionkey = x.extensionkey);

    -- The tree and grid's content providers (Custom orders them, NodePattern picks the tree nodes they
    -- serve), the details dialog's tabs (DetailsPage.*, likewise) and the commands the menus and links
    -- call (Command=Core_X; Download goes on to the Web API);
    -- the administration screens only for the portal's administrators (superusers until the portal names
    -- its administrator role).
    INSERT INTO dbo.dmx_extensions (portalid, accessrights, addon, controltoload, custom, extensionkey, isprivate, nodepattern,
                                    resourcefile, viewbydefault)
    SELECT p_portalid, CASE WHEN x.adminonly THEN COALESCE((SELECT po.administratorroleid FROM dbo.portals po WHERE po.portalid = p_portalid)::text, '-2') || ';' ELSE '-1;' END,
           'Core', x.controltoload, x.custom, x.extensionkey, 0, x.nodepattern,
           'DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources', 0
    FROM (VALUES
        ('Contents.Entries', 'Welnovel.DNN.Modules.DMX.Entities.Entries.EntriesController, Welnovel.DNN.Modules.DMX.Core', '1', '^(ent\d+|recyclebin)$', false),
        ('Contents.Categories', 'Welnovel.DNN.Modules.DMX.Entities.Categories.CategoriesController, Welnovel.DNN.Modules.DMX.Core', '2', '^cat\d+$', false),
        ('Contents.Search', 'Welnovel.DNN.Modules.DMX.Services.Search.SearchController, Welnovel.DNN.Modules.DMX.Core', '3', '^searchresults$', false),
        ('Contents.Approval', 'Welnovel.DNN.Modules.DMX.Services.Approval.ApprovalController, Welnovel.DNN.Modules.DMX.Core', '4', '^nonapproved', false),
        ('DetailsPage.Details', 'Welnovel/DMX/Controls/Details.ascx', '1', '^ent\d+$', false),
        ('Command.Edit', '{defaultedit}', NULL, NULL, false),
        ('Command.Download', 'Welnovel/DMX/API/Entries/Download', NULL, NULL, false),
        ('Command.Mail', 'Welnovel/DMX/Apps/Mail.ascx', NULL, NULL, false),
        ('Command.SubscriptionMgr', 'Welnovel/DMX/Admin/SubscriptionMgr.ascx', NULL, NULL, true),
        ('Command.ViewTemplateEdit', 'Welnovel/DMX/Admin/ViewTemplateEdit.ascx', NULL, NULL, true),
        ('Command.WebConfig', 'Welnovel/DMX/Admin/WebConfiger.ascx', NULL, NULL, true)
    ) x (extensionkey, controltoload, custom, nodepattern, adminonly)
    ON CONFLICT (portalid, extensionkey) DO UPDATE SET accessrights = excluded.accessrights
    WHERE dmx_extensions.accessrights = '-2;' AND excluded.accessrights <> '-2;';

    -- Plain text, which the browser's editor writes (editcontent.ascx, reached by Command=Core_EditContent):
    -- a new entry takes the EditControl of the type it names (Type=File.Txt), an existing one the command's.
    INSERT INTO dbo.dmx_extensions (portalid, accessrights, addon, controltoload, custom, editcontrol, entrytypes, extensionkey,
                                    isprivate, mimetype, resourcefile, viewbydefault)
    SELECT p_portalid, '-1;', 'Core', x.controltoload, x.custom, 'Welnovel/DMX/Controls/Editors/TextEditor.ascx', x.entrytypes,
           x.extensionkey, 0, x.mimetype, 'DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources', x.viewbydefault
    FROM (VALUES ('File.Txt', '{defaultview}', 'txt', NULL, 'text/plain', 1),
                 ('Command.EditContent', 'Welnovel/DMX/editcontent.ascx', NULL, 'File.Txt', NULL, 0)
    ) x (extensionkey, controltoload, custom, entrytypes, mimetype, viewbydefault)
    WHERE NOT EXISTS (SELECT 1 FROM dbo.dmx_extensions e WHERE e.portalid = p_portalid AND e.extensionkey = x.extensionkey);

    -- The thumbnail maker of the image types (EntryProcessor.Thumbnail.*: the script GenerateThumbnails
    -- and imports look it up by entry type).
    INSERT INTO dbo.dmx_extensions (portalid, accessrights, addon, controltoload, entrytypes, extensionkey, isprivate,
                                    resourcefile, viewbydefault)
    SELECT p_portalid, '-1;', 'Core', 'Welnovel.DNN.Modules.DMX.Services.Thumbnails.ThumbnailController, Welnovel.DNN.Modules.DMX.Core',
           'File.Jpg;File.Png;File.Gif;File.Tiff', 'EntryProcessor.Thumbnail.Image', 1,
           'DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources', 0
    WHERE NOT EXISTS (SELECT 1 FROM dbo.dmx_extensions e WHERE e.portalid = p_portalid AND e.extensionkey = 'EntryProcessor.Thumbnail.Image');

    -- Mail me (EntryUtils.MailEntries) mails the user the documents with the template NotifySelf names; a
    -- portal made before it had one gets it.
    INSERT INTO dbo.dmx_logtypes (portalid, logtypekey, resourcefile, attachfile, notifyself)
    SELECT p_portalid, k, 'DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources', (k = 'MailMe')::int, CASE WHEN k = 'MailMe' THEN 'CORE_NOTIFY' END
    FROM unnest(ARRAY['Add', 'Edit', 'Delete', 'Undelete', 'HardDelete', 'Move', 'Lock', 'Unlock', 'Download', 'Approve',
                      'Import', 'MailDoc', 'MailLink', 'MailMe', 'ReceiveDoc', 'ReceiveLink', 'SyncIn', 'SyncOut', 'Synchronize',
                      'Subscribe', 'Unsubscribe']) k
    ON CONFLICT (portalid, logtypekey) DO UPDATE SET attachfile = excluded.attachfile, notifyself = excluded.notifyself
    WHERE dmx_logtypes.notifyself IS NULL AND excluded.notifyself IS NOT NULL;
$$;

CREATE FUNCTION dbo.dmx_fn_portaladded() RETURNS trigger
LANGUAGE plpgsql AS $$
BEGIN
    PERFORM dbo.dmx_prepareportal(NEW.portalid);
    RETURN NEW;
END $$;

DROP TRIGGER IF EXISTS dmx_portaladded ON dbo.portals;
CREATE TRIGGER dmx_portaladded AFTER INSERT OR UPDATE OF administratorroleid ON dbo.portals
    FOR EACH ROW EXECUTE FUNCTION dbo.dmx_fn_portaladded();

DO $$ BEGIN PERFORM dbo.dmx_prepareportal(portalid) FROM dbo.portals; END $$;
