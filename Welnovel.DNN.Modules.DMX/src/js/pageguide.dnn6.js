jQuery(function () {
    tl.pg.init({
        toggleText: 'pageguide_toggle_value',
        closeText: 'pageguide_close_value',
        steps: [
            { target: '.dmxMenuBar', text: 'The menu: what you can do with the folder or the documents you selected.' },
            { target: '.dmxView .TreeView', text: 'The folders. Click one to list its documents; drag documents onto a folder to move them.' },
            { target: '.dmxView .dmxGrid', text: 'The documents of the folder. Click to select, double click to open, right click for the menu.' },
            { target: '.dmxAdminMenu', text: 'Administration of the document library.' },
            { target: '#dnn_ControlPanel', text: 'The DNN control panel: page and module settings.' }
        ]
    });
});
