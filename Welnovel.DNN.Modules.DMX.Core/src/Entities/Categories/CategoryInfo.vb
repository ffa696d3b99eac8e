' Represents one category (its portal, id, name, parent and view order) and gives it to DNN's data
' hydration, token replacement, XML import and export, and JSON output. The move methods read the
' parent's children sorted by view order, change view orders or parents, and save through
' CategoriesController. Name localizations and subcategories are loaded on first access and kept
' in private fields until replaced. HandleServiceRequest follows a slash-separated path down
' through subcategory names and then streams nested JSON, with options taken from
' RequestParameters.
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports System.Xml.Serialization
Imports DotNetNuke.Common.Utilities
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Services.Localization
Imports Welnovel.DNN.Modules.DMX.Services.Web
Imports Welnovel.DNN.Modules.DMX.Security

Namespace Entities.Categories
    ''' <summary>
    ''' Extends the core Category Business Object to include DNN Module framework interfaces
    ''' </summary>
    <Serializable(), XmlRoot("Category"), DataContract()> Public Class CategoryInfo
        Implements DotNetNuke.Entities.Modules.IHydratable
        Implements DotNetNuke.Services.Tokens.IPropertyAccess
        Implements IRequestHandler

        ''' <summary>
        ''' Reads only the five scalar columns. For a DBNull column, DNN's Null.SetNull gives the
        ''' null value for the property's type, and the current value only fixes that type.
        ''' Localizations and subcategories are not touched here and load lazily later.
        ''' </summary>
        Public Sub Fill(dr As IDataReader) Implements DotNetNuke.Entities.Modules.IHydratable.Fill

            Me.PortalId = System.Convert.ToInt32(Null.SetNull(dr("PortalId"), Me.PortalId))
            Me.CategoryId = System.Convert.ToInt32(Null.SetNull(dr("CategoryId"), Me.CategoryId))
            Me.CategoryName = System.Convert.ToString(Null.SetNull(dr("CategoryName"), Me.CategoryName))
            Me.ParentId = System.Convert.ToInt32(Null.SetNull(dr("ParentId"), Me.ParentId))
            Me.ViewOrder = System.Convert.ToInt32(Null.SetNull(dr("ViewOrder"), Me.ViewOrder))

        End Sub

        ''' <summary>
        ''' Maps DNN's hydration key to CategoryId, so setting KeyID also changes the id used by the
        ''' lazy loaders.
        ''' </summary>
        Public Property KeyID() As Integer Implements DotNetNuke.Entities.Modules.IHydratable.KeyID
            Get
                Return Me.CategoryId
            End Get
            Set(ByVal value As Integer)
                Me.CategoryId = value
            End Set
        End Property

        ''' <summary>
        ''' Matches the token name case-insensitively. Numbers use "D" when no format is given, so
        ''' ViewOrder 3 gives "3", and the format "D3" gives "003". The name goes through
        ''' PropertyAccess.FormatString with the raw format. An unknown token sets PropertyNotFound
        ''' and returns DNN's null string.
        ''' </summary>
        Public Function GetProperty(strPropertyName As String, strFormat As String, formatProvider As System.Globalization.CultureInfo, AccessingUser As DotNetNuke.Entities.Users.UserInfo, AccessLevel As DotNetNuke.Services.Tokens.Scope, ByRef PropertyNotFound As Boolean) As String Implements DotNetNuke.Services.Tokens.IPropertyAccess.GetProperty
            Dim OutputFormat As String = String.Empty
            Dim ps As DotNetNuke.Entities.Portals.PortalSettings = DotNetNuke.Entities.Portals.PortalController.Instance.GetCurrentPortalSettings()

            If strFormat = String.Empty Then
                OutputFormat = "D"
            Else
                OutputFormat = strFormat
            End If
            Select Case strPropertyName.ToLower
                Case "portalid" : Return (Me.PortalId.ToString(OutputFormat, formatProvider))
                Case "id", "categoryid" : Return Me.CategoryId.ToString(OutputFormat, formatProvider)
                Case "name", "categoryname" : Return DotNetNuke.Services.Tokens.PropertyAccess.FormatString(Me.CategoryName, strFormat)
                Case "parentid" : Return (Me.ParentId.ToString(OutputFormat, formatProvider))
                Case "vieworder" : Return (Me.ViewOrder.ToString(OutputFormat, formatProvider))
                Case Else
                    PropertyNotFound = True
            End Select

            Return Null.NullString
        End Function

        ''' <summary>
        ''' All output depends only on this object's values, so the token engine may cache it fully.
        ''' </summary>
        Public ReadOnly Property Cacheability() As DotNetNuke.Services.Tokens.CacheLevel Implements DotNetNuke.Services.Tokens.IPropertyAccess.Cacheability
            Get
                Return DotNetNuke.Services.Tokens.CacheLevel.fullyCacheable
            End Get
        End Property

        Public Function GetSchema() As System.Xml.Schema.XmlSchema
            Return Nothing
        End Function

        ''' <summary>
        ''' Moves the forward-only reader to the next element with the given name unless it already
        ''' sits on one, then reads its text, which also moves past it. If no such element follows,
        ''' the reader is no longer on an element and "" is returned. Callers must therefore ask for
        ''' elements in document order.
        ''' </summary>
        Private Function readElement(ByVal reader As System.Xml.XmlReader, ByVal ElementName As String) As String
            If reader.NodeType <> System.Xml.XmlNodeType.Element OrElse reader.Name <> ElementName Then reader.ReadToFollowing(ElementName)
            If reader.NodeType = System.Xml.XmlNodeType.Element Then
                Return (reader.ReadElementContentAsString)
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Reads PortalId, CategoryName, ParentId and ViewOrder in that order. CategoryId is never
        ''' read, so it keeps its current value. A missing or non-numeric integer becomes
        ''' Null.NullInteger. Any failure is logged and then rethrown, wrapped, to the import
        ''' caller.
        ''' </summary>
        Public Sub ReadXml(ByVal reader As System.Xml.XmlReader)

            Try
                If Integer.TryParse(readElement(reader, "PortalId"), Me.PortalId) = False Then Me.PortalId = Null.NullInteger
                Me.CategoryName = readElement(reader, "CategoryName")
                If Integer.TryParse(readElement(reader, "ParentId"), Me.ParentId) = False Then Me.ParentId = Null.NullInteger
                If Integer.TryParse(readElement(reader, "ViewOrder"), Me.ViewOrder) = False Then Me.ViewOrder = Null.NullInteger
            Catch ex As Exception
                ' log the exception
                DotNetNuke.Services.Exceptions.Exceptions.LogException(ex)
                ' Throw an error so the routine that called this module can display it
                Throw New Exception("An error occured during import of an Category", ex)
            End Try
        End Sub

        ''' <summary>
        ''' CategoryId is written first. ReadXml skips past it because readElement seeks forward by
        ''' name. Reading CategoryNameLocalizations here can start a database load if it was not
        ''' loaded before.
        ''' </summary>
        Public Sub WriteXml(ByVal writer As System.Xml.XmlWriter)

            writer.WriteStartElement("Category")
            writer.WriteElementString("CategoryId", Me.CategoryId.ToString)
            writer.WriteElementString("PortalId", Me.PortalId.ToString)
            writer.WriteElementString("CategoryName", Me.CategoryName)
            writer.WriteElementString("ParentId", Me.ParentId.ToString)
            writer.WriteElementString("ViewOrder", Me.ViewOrder.ToString)
            writer.WriteStartElement("CategoryNameLocalizations")
            Me.CategoryNameLocalizations.WriteXml(writer)
            writer.WriteEndElement()

            writer.WriteEndElement()
        End Sub

        Public Function ToXml() As String
            Return ToXml("Category")
        End Function

        ''' <summary>
        ''' Builds one self-closing element with every value as an escaped attribute. For example, a
        ''' name A&amp;B becomes CategoryName="A&amp;amp;B". Localizations are not included.
        ''' </summary>
        Public Function ToXml(elementName As String) As String
            Dim xml As New Text.StringBuilder()
            xml.Append("<")
            xml.Append(elementName)
            Me.AddAttribute(xml, "CategoryId", Me.CategoryId.ToString)
            Me.AddAttribute(xml, "PortalId", Me.PortalId.ToString)
            Me.AddAttribute(xml, "CategoryName", Me.CategoryName)
            Me.AddAttribute(xml, "ParentId", Me.ParentId.ToString)
            Me.AddAttribute(xml, "ViewOrder", Me.ViewOrder.ToString)
            xml.Append(" />")
            Return xml.ToString
        End Function

        Private Sub AddAttribute(ByRef xml As Text.StringBuilder, ByVal attributeName As String, ByVal attributeValue As String)
            xml.Append(" " & attributeName)
            xml.Append("=""" & System.Security.SecurityElement.Escape(attributeValue) & """")
        End Sub

        ''' <summary>
        ''' Only the five members marked DataMember are serialized. The lazily loaded properties
        ''' carry no DataMember attribute, so they never appear in the output.
        ''' </summary>
        Public Sub WriteJSON(ByRef s As System.IO.Stream)
            Dim json As New DataContractJsonSerializer(GetType(CategoryInfo))
            json.WriteObject(s, Me)
        End Sub

        Public Sub New()
        End Sub

        Public Sub New(ByVal CategoryId As Integer, ByVal PortalId As Integer, ByVal CategoryName As String, ByVal ParentId As Integer, ByVal ViewOrder As Integer)
            Me.PortalId = PortalId
            Me.CategoryId = CategoryId
            Me.CategoryName = CategoryName
            Me.ParentId = ParentId
            Me.ViewOrder = ViewOrder
        End Sub

#Region " Properties "

        <DataMember()>
        Public Property PortalId() As Integer

        <DataMember()>
        Public Property CategoryId() As Integer

        <DataMember()>
        Public Property CategoryName() As String

        <DataMember()>
        Public Property ParentId() As Integer

        <DataMember()>
        Public Property ViewOrder() As Integer

#End Region

        ''' <summary>
        ''' Sorts the parent's children by ViewOrder and remembers the last id seen before reaching
        ''' this category. If this category comes first, -1 is passed to GetCategory, and callers
        ''' test the result for Nothing.
        ''' </summary>
        Public Function GetPreviousSibling() As CategoryInfo
            Dim sorted As New System.Data.DataView(CategoriesController.GetSubCategories(Me.PortalId, Me.ParentId), "", "ViewOrder", System.Data.DataViewRowState.CurrentRows)
            Dim prevCatId As Integer = -1
            For Each catRow As System.Data.DataRowView In sorted
                If CInt(catRow("CategoryId")) = Me.CategoryId Then
                    Exit For
                End If
                prevCatId = catRow("CategoryId")
            Next

            Return CategoriesController.GetCategory(prevCatId, Me.PortalId, "")
        End Function

        ''' <summary>
        ''' Sets a flag on reaching this category and takes the next row after it. For orders A=0,
        ''' B=1, C=2, calling this on B returns C. On the last child, -1 goes to GetCategory.
        ''' </summary>
        Public Function GetNextSibling() As CategoryInfo
            Dim sorted As New System.Data.DataView(CategoriesController.GetSubCategories(Me.PortalId, Me.ParentId), "", "ViewOrder", System.Data.DataViewRowState.CurrentRows)
            Dim nextCatId As Integer = -1
            Dim nextCatFound As Boolean = False
            For Each catRow As System.Data.DataRowView In sorted
                If CInt(catRow("CategoryId")) = Me.CategoryId Then
                    nextCatFound = True
                ElseIf nextCatFound Then
                    nextCatId = catRow("CategoryId")
                    Exit For
                End If
            Next

            Return CategoriesController.GetCategory(nextCatId, Me.PortalId, "")
        End Function

        ''' <summary>
        ''' Swaps places with the previous sibling. With this category at 2 and the previous one at
        ''' 1, this category becomes 1 and the other becomes 2. The +1 gives a true swap only while
        ''' view orders are contiguous. Order 0 returns at once because nothing can come before it.
        ''' </summary>
        Public Sub MoveUp()
            If Me.ViewOrder = 0 Then Return

            Dim prevSibling As CategoryInfo = Me.GetPreviousSibling()

            If prevSibling IsNot Nothing Then
                Me.ViewOrder = prevSibling.ViewOrder
                prevSibling.ViewOrder += 1
                CategoriesController.UpdateCategory(prevSibling, False)
                CategoriesController.UpdateCategory(Me, False)
            End If
        End Sub

        ''' <summary>
        ''' Mirrors MoveUp. With this category at 1 and the next one at 2, the two orders trade
        ''' places. The last child finds no next sibling and nothing changes.
        ''' </summary>
        Public Sub MoveDown()

            Dim nextSibling As CategoryInfo = Me.GetNextSibling()
            If nextSibling IsNot Nothing Then
                Me.ViewOrder = nextSibling.ViewOrder
                nextSibling.ViewOrder -= 1
                CategoriesController.UpdateCategory(nextSibling, False)
                CategoriesController.UpdateCategory(Me, False)
            End If
        End Sub

        ''' <summary>
        ''' Nests this category as the last child of its previous sibling. The sibling's current
        ''' child count becomes the new ViewOrder, so three existing children give order 3. Both the
        ''' new parent and the old parent are then re-sorted to close any gap.
        ''' </summary>
        Public Sub MoveRight()
            Dim PreviousSibling As CategoryInfo = Me.GetPreviousSibling()
            If PreviousSibling IsNot Nothing Then
                Dim oldParentId As Integer = Me.ParentId
                Me.ParentId = PreviousSibling.CategoryId
                Me.ViewOrder = PreviousSibling.SubCategories.Count
                CategoriesController.UpdateCategory(Me, False)
                CategoriesController.ResortCategories(Me.PortalId, PreviousSibling.CategoryId)
                CategoriesController.ResortCategories(Me.PortalId, oldParentId)
            End If
        End Sub

        ''' <summary>
        ''' ParentId 0 means the category is at top level, so there is nothing to move out of.
        ''' Otherwise it becomes a sibling of its old parent, placed just after it.
        ''' </summary>
        Public Sub MoveLeft()
            If Me.ParentId = 0 Then
                Return
            End If
            Dim oldParent As CategoryInfo = CategoriesController.GetCategory(Me.ParentId, Me.PortalId, "")
            Me.ParentId = oldParent.ParentId
            Me.ViewOrder = oldParent.ViewOrder + 1
            ' ParentId already points to the grandparent here, so this list holds the old parent's
            ' siblings, the category's new siblings.
            Dim oldParentSiblings As List(Of CategoryInfo) = CategoriesController.GetSubCategories(Me.PortalId, Me.ParentId, "")

            ' Makes room: if the old parent is at 3, this category takes 4 and every sibling at 4
            ' or higher moves up by one. The grandparent is then re-sorted.
            For Each Category As CategoryInfo In oldParentSiblings
                If Category.ViewOrder >= Me.ViewOrder Then
                    Category.ViewOrder += 1
                    CategoriesController.UpdateCategory(Category)
                End If
            Next
            CategoriesController.UpdateCategory(Me, False)
            CategoriesController.ResortCategories(Me.PortalId, Me.ParentId)


        End Sub

        Private _categoryNameLocalizations As LocalizedText

        ''' <summary>
        ''' Loads once on first read. An id of -1 (an unsaved category) gets an empty set. Otherwise
        ''' the rows are fetched from the DataProvider under the CategoryName key. The result is
        ''' cached until the setter or ReadXml replaces it.
        ''' </summary>
        Public Property CategoryNameLocalizations As LocalizedText
            Get
                If _categoryNameLocalizations Is Nothing Then
                    If Me._CategoryId = -1 Then
                        _categoryNameLocalizations = New LocalizedText
                    Else
                        _categoryNameLocalizations = New LocalizedText(DataProvider.Instance.GetCategoryLocalizations(Me.CategoryId), "CategoryName")
                    End If
                End If
                Return _categoryNameLocalizations
            End Get
            Set(value As LocalizedText)
                _categoryNameLocalizations = value
            End Set
        End Property

        Private _subCategories As List(Of CategoryInfo)

        ''' <summary>
        ''' Fetched once for the current thread's culture and then cached, so later changes in the
        ''' database are not seen by this instance.
        ''' </summary>
        Public Property SubCategories As List(Of CategoryInfo)
            Get
                If _subCategories Is Nothing Then
                    _subCategories = CategoriesController.GetSubCategories(Me.PortalId, Me.CategoryId, System.Threading.Thread.CurrentThread.CurrentCulture.Name)
                End If
                Return _subCategories
            End Get
            Set(value As List(Of CategoryInfo))
                _subCategories = value
            End Set
        End Property

        ''' <summary>
        ''' Collects the child elements by name into a Hashtable. Hashtable.Add throws on a repeated
        ''' element name. Unlike the XmlReader version, this one reads CategoryId too. The
        ''' localizations are set straight into the backing field, which skips the lazy database
        ''' load.
        ''' </summary>
        Public Sub ReadXml(ByVal xCat As System.Xml.XmlNode)
            Dim props As New Hashtable
            For Each x As System.Xml.XmlNode In xCat.ChildNodes
                props.Add(x.Name, x.InnerText)
            Next
            props.ReadValue("CategoryId", Me.CategoryId)
            props.ReadValue("CategoryName", Me.CategoryName)
            props.ReadValue("ParentId", Me.ParentId)
            props.ReadValue("PortalId", Me.PortalId)
            props.ReadValue("ViewOrder", Me.ViewOrder)
            Dim locs As New LocalizedText
            locs.ReadXml(xCat.SelectSingleNode("CategoryNameLocalizations"))
            Me._categoryNameLocalizations = locs
        End Sub

        ''' <summary>
        ''' Use nested categories for the JSON
        ''' </summary>
        ''' <param name="s">stream to write json</param>
        ''' <param name="MaxLevel">The maximum levels of categories to be crawled</param>
        Public Sub WriteJSON(ByRef s As System.IO.Stream, MaxLevel As Integer, CurrentLevel As Integer, IncludeEntries As Boolean, IncludeEntriesAllLevels As Boolean, IncludeEntryAttributes As Boolean)
            ' Serializes this object and copies every byte except the last one, which drops the
            ' closing brace. Extra members can then be added to the same object. For example,
            ' {"CategoryId":5,...} is written without its final } and later closed by the } below.
            Dim json As New DataContractJsonSerializer(GetType(CategoryInfo))
            Using ms As New IO.MemoryStream
                json.WriteObject(ms, Me)
                Dim dta(CInt(ms.Length - 1)) As Byte
                ms.Seek(0, IO.SeekOrigin.Begin)
                ms.Read(dta, 0, ms.Length - 1)
                s.Write(dta, 0, ms.Length - 1)
            End Using

            ' The writer leaves the stream open (last argument True) because recursive calls and
            ' the caller still write to it. It encodes UTF-8 without a byte order mark and throws
            ' on invalid characters. Each Flush comes before a child writes to the raw stream, so
            ' the bytes stay in order.
            Using strw As New System.IO.StreamWriter(s, New System.Text.UTF8Encoding(False, True), 1024, True)
                ' A MaxLevel of 0 means no depth limit. With MaxLevel 1, the root at level 0 lists
                ' its children, and those children, at level 1, get no Categories key.
                If CurrentLevel < MaxLevel Or MaxLevel = 0 Then
                    strw.Write(",""Categories"":[")
                    strw.Flush()
                    Dim isFirst As Boolean = True
                    For Each sc As CategoryInfo In Me.SubCategories
                        If Not isFirst Then
                            strw.Write(",")
                            strw.Flush()
                        End If
                        isFirst = False
                        ' Children get entries only when entries are asked for at this level and
                        ' also for all levels.
                        sc.WriteJSON(s, MaxLevel, CurrentLevel + 1, IncludeEntries And IncludeEntriesAllLevels, IncludeEntriesAllLevels, IncludeEntryAttributes)
                    Next
                    strw.Write("]")
                End If
                If IncludeEntries Then
                    strw.Write(",""Entries"":[")
                    strw.Flush()
                    Dim isFirst As Boolean = True
                    ' Entries are selected for the current user and the thread's culture, and each
                    ' one writes its own JSON directly to the stream.
                    For Each ent As EntryInfo In EntriesController.GetCategoryContents(Me.PortalId, Me.CategoryId, Security.DMXUser.GetCurrentUser.UserID, False, System.Threading.Thread.CurrentThread.CurrentCulture.Name)
                        If Not isFirst Then
                            strw.Write(",")
                            strw.Flush()
                        End If
                        isFirst = False
                        ent.WriteJSON(s, MaxLevel, CurrentLevel + 1, True, IncludeEntryAttributes, False, False)
                    Next
                    strw.Write("]")
                End If
                ' Restores the closing brace that was dropped from the serializer's output.
                strw.Write("}")
                strw.Flush()
            End Using
        End Sub

        ''' <summary>
        ''' An empty path means this category is the target: status 200 is set and the nested JSON
        ''' is streamed to the response using the request's options. Otherwise the first segment is
        ''' URL-decoded and compared, ignoring case, with the subcategory names.
        ''' </summary>
        Public Sub HandleServiceRequest(ByRef context As System.Web.HttpContext, settings As Common.Settings.Settings, requestPath As String) Implements IRequestHandler.HandleServiceRequest
            If requestPath = "" Then
                Globals.SetContextResponseCode(context, HttpResponseCode.OK)
                Dim requestParams As New RequestParameters(context.Request)
                Dim sm As IO.Stream = context.Response.OutputStream
                WriteJSON(sm, requestParams.Levels, 0,
                          requestParams.IncludeEntries, requestParams.IncludeEntriesAllLevels, requestParams.IncludeEntryAttributes)
            Else
                'The requested category could be a subcategory
                Dim CatRes() As String = requestPath.Split("/"c)
                Dim subRequest As Boolean = False
                Dim subCategoryName As String = context.Server.UrlDecode(CatRes(0)).ToLower
                For Each sc In Me.SubCategories
                    If sc.CategoryName.ToLower = subCategoryName Then
                        subRequest = True
                        Dim subRequestPath As String = ""
                        If CatRes.Length > 1 Then
                            ' Mid counts from 1, so IndexOf + 2 starts just after the first slash.
                            ' For "News/Local", IndexOf is 4, Mid starts at 6, and the result is
                            ' "Local".
                            subRequestPath = Mid(requestPath, requestPath.IndexOf("/"c) + 2)
                        End If
                        sc.HandleServiceRequest(context, settings, subRequestPath)
                        Exit For
                    End If
                Next
                ' Only the first matching subcategory handles the request. If no name matches, the
                ' request fails as not found.
                If Not subRequest Then
                    Throw ServiceException.NotFound
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Default options: entries on, one level of subcategories, no entries below the top level, no
    ''' entry attributes.
    ''' </summary>
    Public Class RequestParameters
        Public Property IncludeEntries As Boolean = True
        Public Property IncludeEntriesAllLevels As Boolean = False
        Public Property Levels As Integer = 1
        Public Property IncludeEntryAttributes As Boolean = False

        Public Sub New(request As System.Web.HttpRequest)
            request.Params.ReadValue("Entries", IncludeEntries)
            request.Params.ReadValue("EntriesAllLevels", IncludeEntriesAllLevels)
            request.Params.ReadValue("Levels", Levels)
            request.Params.ReadValue("EntryAttributes", IncludeEntryAttributes)

            ' Short parameter names are read after the long ones, so wherever ReadValue assigns a
            ' value, the short name takes precedence.
            request.Params.ReadValue("e", IncludeEntries)
            request.Params.ReadValue("eal", IncludeEntriesAllLevels)
            request.Params.ReadValue("l", Levels)
            request.Params.ReadValue("ea", IncludeEntryAttributes)
        End Sub
    End Class

End Namespace
