' Declares one operation that takes an entry, an event name and parameters, and returns a string.
Imports Welnovel.DNN.Modules.DMX.Entities.Entries

Namespace Framework
    Public Interface IEntryProcessor
        Function ProcessEntry(ByVal Entry As EntryInfo, ByVal EventName As String, ByVal Parameters As System.Collections.Specialized.NameValueCollection) As String
    End Interface
End Namespace
