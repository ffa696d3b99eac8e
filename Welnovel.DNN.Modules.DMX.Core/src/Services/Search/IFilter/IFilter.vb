Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Text

Namespace Services.Search.IFilter

    ''' <summary>Status codes of the Windows IFilter interface.</summary>
    Public Enum FilterReturnCodes As Integer
        ''' <summary>
        ''' Codes with the high bit set are negative Integers and mean failure, while S_OK and the
        ''' FILTER_S_ and FILTER_W_ codes are non-negative and mean success.
        ''' </summary>
        S_OK = 0
        E_ACCESSDENIED = &H80070005
        E_HANDLE = &H80070006
        E_INVALIDARG = &H80070057
        E_OUTOFMEMORY = &H8007000E
        E_NOTIMPL = &H80004001
        E_FAIL = &H80000008
        ''' <summary>
        ''' This code and FILTER_E_NO_MORE_TEXT end the normal GetChunk and GetText loops rather
        ''' than signalling a broken filter.
        ''' </summary>
        FILTER_E_END_OF_CHUNKS = &H80041700
        FILTER_E_NO_MORE_TEXT = &H80041701
        FILTER_E_NO_MORE_VALUES = &H80041702
        FILTER_E_ACCESS = &H80041703
        FILTER_W_MONIKER_CLIPPED = &H41704
        FILTER_E_NO_TEXT = &H80041705
        FILTER_E_NO_VALUES = &H80041706
        FILTER_E_EMBEDDING_UNAVAILABLE = &H80041707
        FILTER_E_LINK_UNAVAILABLE = &H80041708
        FILTER_S_LAST_TEXT = &H41709
        FILTER_S_LAST_VALUES = &H4170A
        FILTER_E_PASSWORD = &H8004170B
        FILTER_E_UNKNOWNFORMAT = &H8004170C
    End Enum

    ''' <summary>IFILTER_INIT flags of IFilter.Init.</summary>
    <Flags()>
    Public Enum FilterInit As Integer
        ''' <summary>
        ''' Each value is a single bit, and the values are combined with Or into the grfFlags
        ''' argument of Init; paragraphs plus spaces gives 1 Or 8 = 9.
        ''' </summary>
        IFILTER_INIT_CANON_PARAGRAPHS = 1
        IFILTER_INIT_HARD_LINE_BREAKS = 2
        IFILTER_INIT_CANON_HYPHENS = 4
        IFILTER_INIT_CANON_SPACES = 8
        IFILTER_INIT_APPLY_INDEX_ATTRIBUTES = 16
        IFILTER_INIT_APPLY_OTHER_ATTRIBUTES = 32
        IFILTER_INIT_INDEXING_ONLY = 64
        IFILTER_INIT_SEARCH_LINKS = 128
        IFILTER_INIT_APPLY_CRAWL_ATTRIBUTES = 256
        IFILTER_INIT_FILTER_OWNED_VALUE_OK = 512
    End Enum

    ''' <summary>
    ''' Sequential layout keeps the native FULLPROPSPEC field order, and propid is pointer-sized so
    ''' it can hold either a numeric property id or a pointer to a name, as ulKind selects.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure FullPropSpec
        Public guidPropSet As Guid
        Public ulKind As Integer
        Public propid As IntPtr
    End Structure

    ''' <summary>STAT_CHUNK: the description of one chunk returned by IFilter.GetChunk.</summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure StatChunk
        ''' <summary>
        ''' GetChunk fills this structure by reference, so field order and types must match the
        ''' native STAT_CHUNK; the cwc fields count UTF-16 characters, not bytes.
        ''' </summary>
        Public idChunk As Integer
        Public breakType As ChunkBreaktype
        Public flags As ChunkState
        Public locale As Integer
        Public attribute As FullPropSpec
        Public idChunkSource As Integer
        Public cwcStartSource As Integer
        Public cwcLenSource As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure FilterRegion
        Public idChunk As Integer
        Public cwcStart As Integer
        Public cwcExtent As Integer
    End Structure

    ''' <summary>The Windows IFilter COM interface; methods in vtable order.</summary>
    <ComImport(), Guid("89BCB740-6119-101A-BCB7-00DD010655AF"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IFilter
        ''' <summary>
        ''' PreserveSig hands back each HRESULT as a value instead of an exception, so end-of-data
        ''' codes arrive as ordinary results; COM calls these members by vtable slot, so their order
        ''' must not change.
        ''' </summary>
        <PreserveSig()> Function Init(ByVal grfFlags As FilterInit, ByVal cAttributes As Integer, ByVal aAttributes As IntPtr, ByRef pdwFlags As FilterFlags) As FilterReturnCodes
        <PreserveSig()> Function GetChunk(ByRef pStat As StatChunk) As FilterReturnCodes
        ''' <summary>
        ''' On entry pcwcBuffer gives the room in awcBuffer in characters, and on return it gives
        ''' the count written; the StringBuilder's capacity must be at least that room.
        ''' </summary>
        <PreserveSig()> Function GetText(ByRef pcwcBuffer As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal awcBuffer As StringBuilder) As FilterReturnCodes
        <PreserveSig()> Function GetValue(ByRef ppPropValue As IntPtr) As FilterReturnCodes
        <PreserveSig()> Function BindRegion(ByVal origPos As FilterRegion, ByRef riid As Guid, ByRef ppunk As IntPtr) As FilterReturnCodes
    End Interface

    ''' <summary>The COM IPersistStream interface (with IPersist's GetClassID first).</summary>
    <ComImport(), Guid("00000109-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IPersistStream
        ''' <summary>
        ''' These Subs have no PreserveSig, so a failing HRESULT from them is raised as a
        ''' COMException; Load hands the filter its content as an IStream.
        ''' </summary>
        Sub GetClassID(ByRef pClassID As Guid)
        <PreserveSig()> Function IsDirty() As Integer
        Sub Load(ByVal pStm As IStream)
        Sub Save(ByVal pStm As IStream, ByVal fClearDirty As Boolean)
        Sub GetSizeMax(ByRef pcbSize As Long)
    End Interface

End Namespace
