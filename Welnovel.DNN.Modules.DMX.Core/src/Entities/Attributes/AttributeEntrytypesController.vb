' Stores and reads the entry type strings linked to an attribute, with each call going straight to
' the shared DataProvider instance. SetAttributeEntrytypes replaces the whole set by deleting
' first and then adding. The other methods add, fetch or delete a single pairing.
Imports System.Collections.Generic
Imports System.Data
Imports Welnovel.DNN.Modules.DMX.Data
Imports DotNetNuke.Common.Utilities

Namespace Entities.Attributes

    Public Class AttributeEntrytypesController


        Public Shared Sub DeleteAttributeEntrytypes(AttributeId As Int32)
            DataProvider.Instance().DeleteAttributeEntrytypes(AttributeId)
        End Sub

        ''' <summary>
        ''' Reads the EntryType column of each row into a new list, so an attribute with no rows
        ''' gives an empty list. Using disposes the reader even if a read throws.
        ''' </summary>
        Public Shared Function GetAttributeEntrytypesByAttribute(AttributeId As Int32) As List(Of String)
            Dim lstEntrytypes As New List(Of String)

            Using dr As IDataReader = DataProvider.Instance().GetAttributeEntrytypesByAttribute(AttributeId)
                While dr.Read()
                    lstEntrytypes.Add(CStr(dr("EntryType")))
                End While
            End Using

            Return lstEntrytypes
        End Function

        ''' <summary>
        ''' Deleting first makes the stored set match the list given. Blank or whitespace-only
        ''' entries are skipped, and other entries are stored as passed, without trimming.
        ''' </summary>
        Public Shared Sub SetAttributeEntrytypes(AttributeId As Int32, Entrytypes As List(Of String))
            DeleteAttributeEntrytypes(AttributeId)
            For Each entrytype As String In Entrytypes
                If Not String.IsNullOrEmpty(entrytype.Trim()) Then
                    DataProvider.Instance().AddAttributeEntrytype(AttributeId, entrytype)
                End If
            Next
        End Sub

        Public Shared Function GetAttributeEntrytype(AttributeId As Int32, EntryType As String) As AttributeEntrytypeInfo
            Return CBO.FillObject(Of AttributeEntrytypeInfo)(DataProvider.Instance().GetAttributeEntrytype(AttributeId, EntryType))
        End Function

        Public Shared Sub AddAttributeEntrytype(objAttributeEntrytype As AttributeEntrytypeInfo)
            DataProvider.Instance().AddAttributeEntrytype(objAttributeEntrytype.AttributeId, objAttributeEntrytype.EntryType)
        End Sub

        Public Shared Sub DeleteAttributeEntrytype(AttributeId As Int32, EntryType As String)
            DataProvider.Instance().DeleteAttributeEntrytype(AttributeId, EntryType)
        End Sub

    End Class

End Namespace
