Namespace UI

    ''' <summary>
    ''' Viewer Base is the base class for all Viewers (editors designed to display entries)
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class ViewerBase
        Inherits ModuleBase

        ''' <summary>
        ''' Fixed defaults of 700 by 500 that a viewer may override. RenderWidth and RenderHeight
        ''' are separate settable values, 1024 by 800 by default.
        ''' </summary>
        Public Overridable ReadOnly Property [PreferredWidth] As Integer
            Get
                Return 700
            End Get
        End Property

        Public Overridable ReadOnly Property [PreferredHeight] As Integer
            Get
                Return 500
            End Get
        End Property

        Public Property RenderWidth As Integer = 1024
        Public Property RenderHeight As Integer = 800

        Private _entry As Entities.Entries.EntryInfo = Nothing
        Private _entryId As Integer = -1
        ''' <summary>
        ''' Loaded from EntryId on first read when no entry is set; -1 means no id. Setting Entry
        ''' does not reset an id already held.
        ''' </summary>
        Public Property Entry As Entities.Entries.EntryInfo
            Get
                    If _entry Is Nothing And _entryId > -1 Then _entry = Entities.Entries.EntriesController.GetEntry(PortalId, _entryId)
                Return _entry
            End Get
            Set(value As Entities.Entries.EntryInfo)
                    _entry = value
            End Set
        End Property

        Public Property EntryId() As Integer
            Get
                    ' Falls back to the loaded entry's id only while no id has been set.
                    If _entryId = -1 And Not _entry Is Nothing Then _entryId = _entry.EntryId
                Return _entryId
            End Get
            Set(value As Integer)
                    _entryId = value
            End Set
        End Property


        ''' <summary>
        ''' LoadMe is used by the ViewControllers
        ''' It is called for the first instance where an entry is authorized.
        ''' </summary>
        ''' <remarks></remarks>
        Public MustOverride Sub LoadMe()

    End Class

End Namespace
