' Reads and writes the values that individual entries hold for attributes, passing single-value
' changes straight to the DMX DataProvider. Lookups come back as one EntryAttributeInfo, an
' EntryAttributesCollection, or a dictionary keyed by AttributeId. Each is built by private fill
' helpers that consume and close the reader. GetAttributeListForEntry can further prune that
' dictionary to attributes whose Applies flag is set. Reader errors in the collection helpers are
' logged rather than raised, so callers get the rows read before the failure.
Imports System.Data
Imports System.Web.Caching
Imports System.Collections.Generic

Imports DotNetNuke
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services

Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Data

Namespace Entities.Attributes

    Public Class EntryAttributesController

#Region " CRUD "
        ''' <summary>
        ''' CBO.FillObject hydrates the first row of the reader into a new object and gives Nothing
        ''' when there is none.
        ''' </summary>
        Public Shared Function GetEntryAttribute(ByVal AttributeId As Integer, ByVal EntryId As Integer, ByVal Locale As String) As EntryAttributeInfo
            Return CBO.FillObject(Of EntryAttributeInfo)(DataProvider.Instance().GetEntryAttribute(AttributeId, EntryId, Locale))
        End Function

        Public Shared Sub AddEntryAttribute(ByVal objEntryAttribute As EntryAttributeInfo)
            DataProvider.Instance().AddEntryAttribute(objEntryAttribute.AttributeId, objEntryAttribute.EntryId, objEntryAttribute.Value)
        End Sub

        Public Shared Sub UpdateEntryAttribute(ByVal objEntryAttribute As EntryAttributeInfo)
            DataProvider.Instance().UpdateEntryAttribute(objEntryAttribute.AttributeId, objEntryAttribute.EntryId, objEntryAttribute.Value)
        End Sub

        Public Shared Sub DeleteEntryAttribute(ByVal AttributeId As Integer, ByVal EntryId As Integer)
            DataProvider.Instance().DeleteEntryAttribute(AttributeId, EntryId)
        End Sub
#End Region

#Region " Selects "
        ''' <summary>
        ''' Goes through the local single-row helper, which reads one row, closes the reader and
        ''' returns Nothing when no value matches.
        ''' </summary>
        Public Shared Function GetEntryAttributeByEntryAndKey(ByVal PortalId As Integer, ByVal EntryId As Integer, ByVal AttributeKey As String, ByVal Locale As String) As EntryAttributeInfo
            Return FillEntryAttributeInfo(DataProvider.Instance().GetEntryAttributeByEntryAndKey(PortalId, EntryId, AttributeKey, Locale))
        End Function

        ''' <summary>
        ''' Rows are appended in reader order with no duplicate check, unlike the dictionary lookups
        ''' below.
        ''' </summary>
        Public Shared Function GetEntryAttributesByEntry(ByVal EntryId As Integer, ByVal Locale As String) As EntryAttributesCollection
            Return FillEntryAttributeInfoCollection(DataProvider.Instance().GetEntryAttributesByEntry(EntryId, Locale))
        End Function


        Public Shared Function GetEntryAttributeListForEntry(ByVal PortalId As Integer, ByVal EntryId As Integer, ByVal EntryType As String, ByVal Locale As String) As Dictionary(Of Integer, EntryAttributeInfo)
            Return FillEntryAttributeInfoDictionaryIntegerIndexed(DataProvider.Instance.GetEntryAttributeListForEntry(PortalId, EntryId, EntryType, Locale))
        End Function

        ''' <summary>
        ''' Shorthand for the overload below with IncludePrivate set to False.
        ''' </summary>
        Public Shared Function GetPortalAttributeListWithEntryData(ByVal PortalId As Integer, ByVal EntryId As Integer, ByVal EntryType As String, ByVal Locale As String) As Dictionary(Of Integer, EntryAttributeInfo)
            Return GetPortalAttributeListWithEntryData(PortalId, EntryId, EntryType, False, Locale)
        End Function

        Public Shared Function GetPortalAttributeListWithEntryData(ByVal PortalId As Integer, ByVal EntryId As Integer, ByVal EntryType As String, IncludePrivate As Boolean, ByVal Locale As String) As Dictionary(Of Integer, EntryAttributeInfo)
            Return FillEntryAttributeInfoDictionaryIntegerIndexed(DataProvider.Instance.GetPortalAttributeListWithEntryData(PortalId, EntryId, EntryType, IncludePrivate, Locale))
        End Function

        ''' <summary>
        ''' Rows from the provider are first reduced to one per AttributeId; with OnlyApplies, the
        ''' ones that do not apply are then removed.
        ''' </summary>
        Public Shared Function GetAttributeListForEntry(ByVal PortalId As Integer, ByVal CollectionId As Integer, ByVal EntryId As Integer, ByVal EntryType As String, IncludePrivate As Boolean, OnlyApplies As Boolean, ByVal Locale As String) As Dictionary(Of Integer, EntryAttributeInfo)
            Dim objCol As Dictionary(Of Integer, EntryAttributeInfo) = FillEntryAttributeInfoDictionaryIntegerIndexed(DataProvider.Instance.GetAttributeListForEntry(PortalId, CollectionId, EntryId, EntryType, IncludePrivate, Locale))
            If OnlyApplies Then
                ' The keys are copied into a new list because removing from a Dictionary while
                ' enumerating its Keys raises InvalidOperationException. With keys 3, 7 and 9,
                ' where only 7 does not apply, the result holds 3 and 9.
                For Each attributeId As Integer In New List(Of Integer)(objCol.Keys)
                    If Not objCol(attributeId).Applies Then objCol.Remove(attributeId)
                Next
            End If
            Return objCol
        End Function

        ''' <summary>
        ''' Results are keyed by AttributeId. A second row with the same AttributeId is passed
        ''' over, so the row of the first entry found is kept.
        ''' </summary>
        Public Shared Function GetEntryAttributesByKeyAndValue(ByVal PortalID As Integer, ByVal AttributeKey As String, ByVal AttributeValue As String, ByVal Locale As String) As Dictionary(Of Integer, EntryAttributeInfo)
            Return FillEntryAttributeInfoDictionaryIntegerIndexed(DataProvider.Instance.GetEntryAttributesByKeyAndValue(PortalID, AttributeKey, AttributeValue, Locale))
        End Function

#End Region

#Region " Updates "
        Public Shared Sub DeleteEntryAttributesByEntry(ByVal EntryId As Integer)
            DataProvider.Instance().DeleteEntryAttributesByEntry(EntryId)
        End Sub

        ''' <summary>
        ''' Hands the path and both attribute ids to the provider unchanged; which values move is
        ''' decided there.
        ''' </summary>
        Public Shared Sub MoveEntryAttributes(ByVal Path As String, ByVal OldAttributeId As Integer, ByVal NewAttributeId As Integer)
            DataProvider.Instance().MoveEntryAttributes(Path, OldAttributeId, NewAttributeId)
        End Sub

#End Region

#Region " Private Methods "
        Private Shared Function FillEntryAttributeInfo(ByVal dr As IDataReader) As EntryAttributeInfo
            Return FillEntryAttributeInfo(dr, True, True)
        End Function

        ''' <summary>
        ''' When CheckForOpenDataReader is set, the helper reads the row itself and yields Nothing
        ''' on an empty result. The loop helpers pass False for both flags because they have already
        ''' called Read and still need the reader open.
        ''' </summary>
        Private Shared Function FillEntryAttributeInfo(ByVal dr As IDataReader, ByVal CheckForOpenDataReader As Boolean, ByVal CloseReader As Boolean) As EntryAttributeInfo
            Dim objEntryAttribute As EntryAttributeInfo = New EntryAttributeInfo
            Dim objSecurity As New Welnovel.DNN.Modules.DMX.Security.Permissions.EntryPermissionController
            Dim fetch As Boolean = True
            If CheckForOpenDataReader Then
                fetch = False
                If dr.Read Then
                    fetch = True
                End If
            End If
            If fetch Then
                objEntryAttribute.Fill(dr)
            Else
                objEntryAttribute = Nothing
            End If
            If CloseReader Then dr.Close()
            Return objEntryAttribute
        End Function

        Private Shared Function FillEntryAttributeInfoCollection(ByVal dr As IDataReader) As EntryAttributesCollection
            Dim objCol As New EntryAttributesCollection
            Try
                ' Any exception ends the read, is logged, and leaves the collection with the rows
                ' added before it; Finally closes the reader in every case.
                While dr.Read()
                    Dim objEntryAttribute As EntryAttributeInfo = FillEntryAttributeInfo(dr, False, False)
                    objCol.Add(objEntryAttribute)
                End While
            Catch exc As Exception
                DotNetNuke.Services.Exceptions.Exceptions.LogException(exc)
            Finally
                If Not dr Is Nothing Then
                    dr.Close()
                End If
            End Try
            Return objCol
        End Function

        ''' <summary>
        ''' A row is stored under its AttributeId, so attribute 12 is found at objCol(12). A
        ''' later row with the same id is passed over, and the read goes on.
        ''' </summary>
        Private Shared Function FillEntryAttributeInfoDictionaryIntegerIndexed(ByVal dr As IDataReader) As Dictionary(Of Integer, EntryAttributeInfo)
            Dim objCol As New Dictionary(Of Integer, EntryAttributeInfo)
            Try
                ' As with the collection helper, a failure is logged and the partly filled
                ' dictionary is returned after Finally closes the reader.
                While dr.Read()
                    Dim objEntryAttribute As EntryAttributeInfo = FillEntryAttributeInfo(dr, False, False)
                    If Not objCol.ContainsKey(objEntryAttribute.AttributeId) Then objCol.Add(objEntryAttribute.AttributeId, objEntryAttribute)
                End While
            Catch exc As Exception
                DotNetNuke.Services.Exceptions.Exceptions.LogException(exc)
            Finally
                If Not dr Is Nothing Then
                    dr.Close()
                End If
            End Try
            Return objCol
        End Function

#End Region

    End Class

End Namespace
