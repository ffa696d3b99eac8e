Imports Welnovel.DNN.Modules.DMX.Entities.Entries

Namespace UI

    ''' <summary>
    ''' Base of the parts of the entry editor (upload, core metadata, categories, custom
    ''' attributes). The editor hands each part the entry and its context, asks it to load its
    ''' settings, and on submit lets it write into the entry; a part reports problems through
    ''' ThrowError, IsInError and ErrorMessage.
    ''' </summary>
    Public MustInherit Class EntrySettingsBase
        Inherits ModuleBase

        Private _isInError As Boolean = False
        Private _errorMessage As String = ""

        Public Property CurrentEntry As EntryInfo
        Public Property EntryId As Integer = -1
        Public Property CollectionId As Integer = -1
        Private _entryType As String = ""

        ''' <summary>The type of the entry the part edits: CurrentEntry's once it is set, else the type set here.</summary>
        Public Property EntryType As String
            Get
                Return If(CurrentEntry Is Nothing, _entryType, CurrentEntry.EntryType)
            End Get
            Set(value As String)
                _entryType = value
            End Set
        End Property
        Public Property MultiSelect As Boolean = False

        ''' <summary>The files uploaded for the entry or entries being created.</summary>
        Public Property UploadedFiles As List(Of Services.Upload.Upload) = New List(Of Services.Upload.Upload)

        ''' <summary>True when one edit applies to several uploaded files.</summary>
        Public ReadOnly Property IsInMultiEdit As Boolean
            Get
                Return UploadedFiles IsNot Nothing AndAlso UploadedFiles.Count > 1
            End Get
        End Property

        Public Overridable Property IsInError As Boolean
            Get
                Return _isInError
            End Get
            Set(value As Boolean)
                _isInError = value
            End Set
        End Property

        Public Overridable Property ErrorMessage As String
            Get
                Return _errorMessage
            End Get
            Set(value As String)
                _errorMessage = value
            End Set
        End Property

        ''' <summary>Marks the part as in error with the message shown to the user.</summary>
        Public Sub ThrowError(ByVal message As String)
            IsInError = True
            ErrorMessage = message
        End Sub

        Public MustOverride Sub LoadSettings()

        Public MustOverride Sub WriteToCurrentEntry(ByRef EntryToUpdate As EntryInfo)

        ''' <summary>Called before the entry is saved.</summary>
        Public Overridable Sub BeforeSubmit(ByRef EntryBeingUpdated As EntryInfo)
        End Sub

        ''' <summary>Called after the entry is saved, e.g. to store what needs its EntryId.</summary>
        Public Overridable Sub AfterSubmit(ByRef EntryBeingUpdated As EntryInfo)
        End Sub

    End Class

End Namespace
