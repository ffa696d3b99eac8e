' EditorBase is a base for editor controls that links Entry and EntryId lazily: setting only the
' id loads the entry on first read, and setting only the entry yields its id.
Namespace UI

    Public MustInherit Class EditorBase
        Inherits ModuleBase

        Private _entry As Entities.Entries.EntryInfo = Nothing
        Private _entryId As Integer = -1
        Public Property Entry As Entities.Entries.EntryInfo
            Get
                    ' The entry is loaded once and then cached. An id of -1 means no entry, so
                    ' Entry stays Nothing.
                    If _entry Is Nothing And _entryId > -1 Then _entry = Entities.Entries.EntriesController.GetEntry(PortalId, _entryId)
                Return _entry
            End Get
            Set(value As Entities.Entries.EntryInfo)
                    _entry = value
            End Set
        End Property

        Public Property EntryId() As Integer
            Get
                    ' Takes the id from the entry only while no id has been set. Setting Entry
                    ' later does not change an id that was already read.
                    If _entryId = -1 And Not _entry Is Nothing Then _entryId = _entry.EntryId
                Return _entryId
            End Get
            Set(value As Integer)
                    _entryId = value
            End Set
        End Property

        ''' <summary>
        ''' LoadEntry is used by the EditorController to load the entity if the editor is opened with just the EntryId
        ''' </summary>
        ''' <remarks></remarks>
        Public MustOverride Sub LoadEntry()
        ''' <summary>
        ''' Subclasses supply the content as a stream, decide which file extensions they accept, and
        ''' name a default extension.
        ''' </summary>
        Public MustOverride Function GetContent() As IO.Stream
        Public MustOverride Function IsExtensionValid(extension As String) As Boolean
        Public MustOverride Function DefaultExtension() As String

    End Class


End Namespace
