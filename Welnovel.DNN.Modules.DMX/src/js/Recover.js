/* DMX: recovering deleted entries (Admin/Recover.ascx). Ticking a deleted folder ticks what
   was deleted with it, so the folder comes back with its contents; the checks go back on Recover. */
function dmxRecoverCheck(sender, args) {
    var checked = args.node.get_checked();
    (function walk(nodes) {
        for (var i = 0; i < nodes.length; i++) {
            if (nodes[i].get_checked() !== checked) { nodes[i].set_checked(checked); }
            walk(nodes[i].get_nodes());
        }
    })(args.node.get_nodes());
}
