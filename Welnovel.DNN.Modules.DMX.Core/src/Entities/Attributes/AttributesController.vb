' Moves attribute definitions between the DMX DataProvider and AttributeInfo objects through
' shared methods, with no state of its own. Writes save the attribute row first, then its
' per-locale names and the entry types it applies to, so the attribute id must exist before those
' follow-up calls. Reads hydrate one object through CBO, turn a reader into a DataView, or walk
' the reader row by row in the private fill helpers, which key dictionaries by addon and attribute
' key. The loop helpers log any exception, return what was read up to that point and close the
' reader in Finally.
Imports System.Data
Imports System.Web.Caching
Imports System.Collections.Generic

Imports DotNetNuke
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services

Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Data

Namespace Entities.Attributes

    Public Class AttributesController

#Region " CRUD "
        Public Shared Function GetAttribute(ByVal AttributeId As Integer, ByVal Locale As String) As AttributeInfo
            Return CBO.FillObject(Of AttributeInfo)(DataProvider.Instance().GetAttribute(AttributeId, Locale))
        End Function

        ''' <summary>
        ''' ByRef lets the caller's object receive the new id and any generated key. The insert has
        ''' to come first because the fallback key is built from the id the database returns: id 42
        ''' with an empty Key becomes att42 and is written back with a second update call.
        ''' </summary>
        Public Shared Function AddAttribute(ByRef objAttribute As AttributeInfo) As Integer
            objAttribute.AttributeId = DataProvider.Instance().AddAttribute(objAttribute.PortalId, objAttribute.Addon, objAttribute.AttributeName, objAttribute.CollectionId, objAttribute.ControlToLoad, objAttribute.IsPrivate, objAttribute.Key, objAttribute.Required, objAttribute.ResourceFile, objAttribute.ShowInUI, objAttribute.Values, objAttribute.ValueType, objAttribute.ViewOrder)
            If (objAttribute.Key = "") Then
                objAttribute.Key = "att" & objAttribute.AttributeId.ToString
                DataProvider.Instance().UpdateAttribute(objAttribute.PortalId, objAttribute.Addon, objAttribute.AttributeId, objAttribute.AttributeName, objAttribute.CollectionId, objAttribute.ControlToLoad, objAttribute.IsPrivate, objAttribute.Key, objAttribute.Required, objAttribute.ResourceFile, objAttribute.ShowInUI, objAttribute.Values, objAttribute.ValueType, objAttribute.ViewOrder)
            End If

            ' Each locale in the name map becomes one localization call, and the entry type links
            ' are then set through AttributeEntrytypesController; both steps need the id assigned
            ' above.
            For Each Locale As String In objAttribute.AttributeNameLocalizations.Keys
                DataProvider.Instance().SetAttributeLocalization(objAttribute.AttributeId, Locale, objAttribute.AttributeNameLocalizations(Locale))
            Next
            AttributeEntrytypesController.SetAttributeEntrytypes(objAttribute.AttributeId, objAttribute.EntryTypes)
            Return objAttribute.AttributeId
        End Function

        ''' <summary>
        ''' Saves the row, localized names and entry types in the same order as AddAttribute, but
        ''' leaves an empty Key as it is.
        ''' </summary>
        Public Shared Sub UpdateAttribute(ByVal objAttribute As AttributeInfo)
            DataProvider.Instance().UpdateAttribute(objAttribute.PortalId, objAttribute.Addon, objAttribute.AttributeId, objAttribute.AttributeName, objAttribute.CollectionId, objAttribute.ControlToLoad, objAttribute.IsPrivate, objAttribute.Key, objAttribute.Required, objAttribute.ResourceFile, objAttribute.ShowInUI, objAttribute.Values, objAttribute.ValueType, objAttribute.ViewOrder)
            For Each Locale As String In objAttribute.AttributeNameLocalizations.Keys
                DataProvider.Instance().SetAttributeLocalization(objAttribute.AttributeId, Locale, objAttribute.AttributeNameLocalizations(Locale))
            Next
            AttributeEntrytypesController.SetAttributeEntrytypes(objAttribute.AttributeId, objAttribute.EntryTypes)
        End Sub

        Public Shared Sub DeleteAttribute(ByVal AttributeId As Integer)
            DataProvider.Instance().DeleteAttribute(AttributeId)
        End Sub
#End Region

#Region " Selects "
        ''' <summary>
        ''' Only the presence of a first row matters; Using disposes the reader whether or not a row
        ''' was found.
        ''' </summary>
        Public Shared Function PortalHasAttributes(ByVal PortalId As Integer, ByVal Locale As String) As Boolean
            Using dr As IDataReader = DataProvider.Instance.GetAttributesByPortal(PortalId, Locale)
                Return dr.Read
            End Using
        End Function

        ''' <summary>
        ''' Same single-row test as above, limited to one entry type.
        ''' </summary>
        Public Shared Function HasAttributesAvailable(ByVal PortalId As Integer, ByVal EntryType As String, ByVal Locale As String) As Boolean
            Using dr As IDataReader = DataProvider.Instance.GetAttributesByEntryType(PortalId, EntryType, Locale)
                Return dr.Read
            End Using
        End Function

        Public Shared Function GetAttributesByEntryType(PortalID As Integer, EntryType As String, Locale As String) As Dictionary(Of String, AttributeInfo)
            Return FillAttributeInfoDictionary(DataProvider.Instance.GetAttributesByEntryType(PortalID, EntryType, Locale))
        End Function

        ''' <summary>
        ''' The whole result is copied into a DataTable. The view then keeps only rows whose
        ''' IsPrivate column is 0 and orders them by ViewOrder ascending, so private attributes are
        ''' left out of this list.
        ''' </summary>
        Public Shared Function GetAttributeList(ByVal PortalId As Integer, ByVal EntryType As String, ByVal Locale As String) As DataView
            Dim dt As DataTable = DotNetNuke.Common.Globals.ConvertDataReaderToDataTable(DataProvider.Instance.GetAttributesByEntryType(PortalId, EntryType, Locale))
            Return New DataView(dt) With {.RowFilter = "IsPrivate=0", .Sort = "ViewOrder"}
        End Function

        ''' <summary>
        ''' Mirrors the fallback in AddAttribute so rows saved without a key still get a stable
        ''' name: a row with an empty Key and AttributeId 5 yields att5.
        ''' </summary>
        Public Shared Function GetAttributeKey(ByVal ir As IDataReader) As String
            Dim attkey As String = GetAString(ir("Key"))
            If attkey = "" Then attkey = "att" & ir("AttributeId")
            Return attkey
        End Function

        Public Shared Function FindAttributeByKey(ByVal Name As String, ByVal portalId As Integer, ByVal Locale As String) As AttributeInfo
            Return CBO.FillObject(Of AttributeInfo)(DataProvider.Instance.FindAttributeByKey(Name, portalId, Locale))
        End Function

        Public Shared Function GetAttributesByAddon(ByVal AddonKey As String, ByVal Locale As String) As Dictionary(Of String, AttributeInfo)
            Return FillAttributeInfoDictionary(DataProvider.Instance.GetAttributesByAddon(AddonKey, Locale))
        End Function

        Public Shared Function GetAttributesByPortal(ByVal PortalID As Integer, ByVal Locale As String) As Dictionary(Of String, AttributeInfo)
            Return FillAttributeInfoDictionary(DataProvider.Instance.GetAttributesByPortal(PortalID, Locale))
        End Function
#End Region

#Region " Updates "
        Public Shared Sub MoveAttribute(ByVal PortalId As Integer, ByVal AttributeId As Integer, ByVal Displacement As Integer)
            DataProvider.Instance.MoveAttribute(PortalId, AttributeId, Displacement)
        End Sub
#End Region

#Region " Private Methods "
        ''' <summary>
        ''' Reads one row itself, closes the reader and returns Nothing when the result is empty.
        ''' </summary>
        Private Shared Function FillAttributeInfo(ByVal dr As IDataReader) As AttributeInfo
            Return FillAttributeInfo(dr, True, True)
        End Function

        ''' <summary>
        ''' With CheckForOpenDataReader, the helper advances the reader and returns Nothing if no
        ''' row exists; without it, the caller must already have positioned the reader on a row. The
        ''' loop helpers pass False for CloseReader so the reader stays open for the next row.
        ''' </summary>
        Private Shared Function FillAttributeInfo(ByVal dr As IDataReader, ByVal CheckForOpenDataReader As Boolean, ByVal CloseReader As Boolean) As AttributeInfo
            Dim objAttribute As AttributeInfo = New AttributeInfo
            Dim objSecurity As New Welnovel.DNN.Modules.DMX.Security.Permissions.EntryPermissionController
            Dim fetch As Boolean = True
            If CheckForOpenDataReader Then
                fetch = False
                If dr.Read Then
                    fetch = True
                End If
            End If
            If fetch Then
                objAttribute.Fill(dr)
            Else
                objAttribute = Nothing
            End If
            If CloseReader Then dr.Close()
            Return objAttribute
        End Function

        Private Shared Function FillAttributeInfoCollection(ByVal dr As IDataReader) As List(Of AttributeInfo)
            Dim objCol As New List(Of AttributeInfo)
            Try
                ' An exception from any row stops the loop; it is logged, the reader is closed in
                ' Finally, and the rows read so far are returned.
                While dr.Read()
                    Dim objAttribute As AttributeInfo = FillAttributeInfo(dr, False, False)
                    objCol.Add(objAttribute)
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

        Private Shared Function FillAttributeInfoDictionary(ByVal dr As IDataReader) As Dictionary(Of String, AttributeInfo)
            Dim objCol As New Dictionary(Of String, AttributeInfo)
            Try
                While dr.Read()
                    Dim objAttribute As AttributeInfo = FillAttributeInfo(dr, False, False)
                    ' Entries are keyed as Addon.Key, so addon core with key att42 is stored under
                    ' core.att42. Dictionary.Add throws on a repeated key, which ends the loop
                    ' through the Catch below with the earlier rows kept.
                    objCol.Add(objAttribute.Addon & "." & objAttribute.Key, objAttribute)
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
