Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.CompilerServices

Namespace Lucene
    ''' <summary>
    ''' Bit flags that may be combined with Or. The declaration order does not follow the numeric
    ''' values, and only the values matter.
    ''' </summary>
    <Flags()> _
    Public Enum IFILTER_INIT As UInt32
        NONE = 0 ' Nothing special for this call
        CANON_PARAGRAPHS = 1 ' Return canonical paragraph breaks as special '\n' chunks
        HARD_LINE_BREAKS = 2 ' Treat a phys line end as a logical para break (for text)
        CANON_HYPHENS = 4
        CANON_SPACES = 8
        APPLY_INDEX_ATTRIBUTES = 16 ' Apply any "Index Attributes" specified in the persistent handler for this doc
        APPLY_CRAWL_ATTRIBUTES = 256 ' Apply any "Crawl Attributes" specified in the persistent handler for this doc
        APPLY_OTHER_ATTRIBUTES = 32 ' Apply any "Other props it can compute quickly" ( size, create, write times )
        INDEXING_ONLY = 64  ' Ignore any text that is suitable for hit-highlighting only
        SEARCH_LINKS = 128  ' Return a chunk for each thing in the doc that should be searched as an A element in HTML
        FILTER_OWNED_VALUE_OK = 512 ' Caller will call ReleaseCachedValues and GetValue for CHUNK_VALUE chunks after GetChunk returns CHUNK_VALUE
    End Enum

    <Flags()> _
    Public Enum CHUNKSTATE As Integer
        CHUNK_TEXT = &H1 ' Current chunk contains text
        CHUNK_VALUE = &H2 ' Current chunk contains a value
        CHUNK_FILTER_OWNED_VALUE = &H4 ' Callcer should call IFIlter::GetValues to obtain the value
    End Enum

    ' in the STAT_CHUNK structure which returned by a call to
    ' IFilter.GetChunk()
    Public Enum CHUNK_BREAKTYPE As Integer
        ''' <summary>
        ''' These values must match the native break-type numbering, because they are read straight
        ''' from the chunk structure.
        ''' </summary>
        CHUNK_NO_BREAK = 0
        CHUNK_EOW = 1
        CHUNK_EOS = 2
        CHUNK_EOP = 3
        CHUNK_EOC = 4
    End Enum

#Region "IFilter Struct"

    ' Describes a chunk obtained by a call to the
    ' IFilter.GetChunk() method
    <StructLayoutAttribute(LayoutKind.Sequential)> _
    Public Structure FILTERREGION
        ''' <summary>
        ''' Sequential layout keeps these three 32-bit fields in the native order, so they must not
        ''' be reordered or retyped.
        ''' </summary>
        Public idChunk As UInteger ' The unique chunk identifier
        Public cwcStart As UInteger ' The offset, in characters, of the chunk
        Public cwcExtent As UInteger ' The number of characters in the chunk
    End Structure

    ''' <summary>
    ''' The FULLPROPSPEC can be used for calls on IFilters
    ''' </summary>
    ''' <remarks></remarks>
    <StructLayoutAttribute(LayoutKind.Sequential)> _
    Public Structure FULLPROPSPEC
        Public guidPropSet As Guid
        Public psProperty As PROPSPEC
    End Structure
#End Region

#Region "IFilter Interface"
    ''' <summary>
    ''' This GUID is the interface id the COM object is queried for and must match the native
    ''' IFilter id.
    ''' </summary>
    <ComImportAttribute(), _
    GuidAttribute("89BCB740-6119-101A-BCB7-00DD010655AF"), _
    InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface IFilter
        ''' <summary>
        ''' Methods must stay in this order because COM calls them by vtable position. PreserveSig
        ''' returns the status code instead of throwing, so callers must check it, for example to
        ''' detect the end of chunks.
        ''' </summary>
        <PreserveSig()> _
        Function Init(<MarshalAsAttribute(UnmanagedType.U4)> ByVal grfFlags As IFILTER_INIT, ByVal cAttributes As UInt32, <MarshalAs(UnmanagedType.LPArray, sizeparamindex:=1)> ByVal aAttributes() As FULLPROPSPEC, ByRef pdwFlags As UInt32) As IFilterReturnCodes
        <PreserveSig()> _
        Function GetChunk(ByRef pStat As STAT_CHUNK) As IFilterReturnCodes
        ''' <summary>
        ''' pcwcBuffer carries the buffer capacity in characters on entry and the number written on
        ''' return, so the StringBuilder needs at least that capacity.
        ''' </summary>
        <PreserveSig()> _
        Function GetText(ByRef pcwcBuffer As UInt32, <MarshalAs(UnmanagedType.LPWStr)> ByVal buffer As StringBuilder) As IFilterReturnCodes
        ''' <summary>
        ''' These two lack PreserveSig, so a failure status is raised as an exception instead of
        ''' being returned.
        ''' </summary>
        Sub GetValue(ByRef ppPropValue As UIntPtr)
        Sub BindRegion(<MarshalAs(UnmanagedType.Struct)> ByVal origPos As FILTERREGION, ByRef riid As Guid, ByRef ppunk As UIntPtr)
    End Interface
#End Region

End Namespace
