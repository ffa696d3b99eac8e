' A two-list picker: callers pass candidate ListItems through Available and a semicolon-delimited
' string of chosen values through Assigned. On the first request, PreRender splits the candidates
' between the available and assigned boxes. On postback, four link buttons move the selected
' items, or all items, from one box to the other, and the box that receives them is re-sorted by
' text, ignoring case, through ListItemComparer. Callers read the user's choices back through the
' Assigned getter, which is built from the assigned box's current items. Width, height and enabled
' state take effect only if they are set before Load on the first request.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace UI.WebControls
    Public Class RoleListControl
        Inherits UserControl

        Protected WithEvents lstAvailable As Global.System.Web.UI.WebControls.ListBox
        Protected WithEvents cmdAdd As Global.System.Web.UI.WebControls.LinkButton
        Protected WithEvents cmdRemove As Global.System.Web.UI.WebControls.LinkButton
        Protected WithEvents cmdAddAll As Global.System.Web.UI.WebControls.LinkButton
        Protected WithEvents cmdRemoveAll As Global.System.Web.UI.WebControls.LinkButton
        Protected WithEvents lstAssigned As Global.System.Web.UI.WebControls.ListBox

        ''' <summary>
        ''' Width and height strings from the caller, applied in Page_Load on the first request and
        ''' then copied into ViewState.
        ''' </summary>
        Private _ListBoxWidth As String = ""
        Private _ListBoxHeight As String = ""
        ''' <summary>
        ''' Candidate items that InitLists enumerates directly, so this needs a value before
        ''' PreRender on the first request.
        ''' </summary>
        Private _Available As ArrayList
        ''' <summary>
        ''' Values that start out assigned, each followed by a semicolon, for example "3;17;".
        ''' </summary>
        Private _Assigned As String
        Private _Enabled As Boolean = True

        Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label

        Public Property ListBoxWidth() As String
            Get
                ' Reads the ViewState copy keyed by ClientID that Page_Load writes, not the field
                ' the setter fills.
                Return Convert.ToString(ViewState(Me.ClientID & "_ListBoxWidth"))
            End Get
            Set(ByVal Value As String)
                _ListBoxWidth = Value
            End Set
        End Property

        Public Property ListBoxHeight() As String
            Get
                Return Convert.ToString(ViewState(Me.ClientID & "_ListBoxHeight"))
            End Get
            Set(ByVal Value As String)
                _ListBoxHeight = Value
            End Set
        End Property

        Public WriteOnly Property Available() As ArrayList
            Set(ByVal Value As ArrayList)
                _Available = Value
            End Set
        End Property

        ''' <summary>
        ''' The getter is rebuilt from lstAssigned rather than from _Assigned. Items with values 3
        ''' and 7 give "3;7;", with a trailing semicolon, and an empty box gives "".
        ''' </summary>
        Public Property Assigned() As String
            Get
                Dim li As ListItem
                Dim strAssigned As String = ""

                For Each li In Me.lstAssigned.Items
                    strAssigned = strAssigned & li.Value & ";"
                Next

                Return strAssigned
            End Get
            Set(ByVal Value As String)
                _Assigned = Value
            End Set
        End Property

        Public WriteOnly Property Enabled() As Boolean
            Set(ByVal Value As Boolean)
                _Enabled = Value
            End Set
        End Property

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            Try
                ' Size and enabled state are applied only on the first request.
                If Not (Page.IsPostBack) Then

                    If _ListBoxWidth <> "" Then
                        ' Unit.Parse takes strings such as "200px" or "50%". A string it cannot
                        ' parse throws, and the Catch below rethrows that with a "RoleListControl
                        ' Error" prefix.
                        Me.lstAvailable.Width = System.Web.UI.WebControls.Unit.Parse(_ListBoxWidth)
                        Me.lstAssigned.Width = System.Web.UI.WebControls.Unit.Parse(_ListBoxWidth)
                    End If

                    If _ListBoxHeight <> "" Then
                        Me.lstAvailable.Height = System.Web.UI.WebControls.Unit.Parse(_ListBoxHeight)
                        Me.lstAssigned.Height = System.Web.UI.WebControls.Unit.Parse(_ListBoxHeight)
                    End If

                    Me.lstAvailable.Enabled = _Enabled
                    Me.lstAssigned.Enabled = _Enabled

                    ' Stored under keys prefixed with ClientID so that the property getters can
                    ' read them on later requests.
                    Me.ViewState(Me.ClientID & "_ListBoxWidth") = _ListBoxWidth
                    Me.ViewState(Me.ClientID & "_ListBoxHeight") = _ListBoxHeight
                End If
            Catch exc As Exception
                'Module failed to load
                Throw New Exception("RoleListControl Error: " & exc.Message)
            End Try
        End Sub

        Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
            ' The boxes are bound only once. On postback their items come back from view state,
            ' and the click handlers change them from there.
            If Not (IsPostBack) Then
                InitLists()
            End If
        End Sub

        Public Sub InitLists()
            Dim li As ListItem
            Dim ar As New ArrayList
            Dim ar2 As New ArrayList

            For Each li In _Available
                ' Both sides are wrapped in semicolons so a value matches only as a whole token.
                ' With _Assigned "3;17;", the search text ";3;17;" contains ";3;" but not ";7;".
                ' The last value needs its trailing semicolon: with "3;17", the value 17 lands in
                ' the available list.
                If InStr(";" & _Assigned, ";" & li.Value & ";") = 0 Then
                    ar.Add(li)
                Else
                    ar2.Add(li)
                End If
            Next

            ' The items are ListItems, so their own Text and Value properties feed the binding.
            Me.lstAvailable.DataTextField = "Text"
            Me.lstAvailable.DataValueField = "Value"
            Me.lstAvailable.DataSource = ar
            Me.lstAvailable.DataBind()

            Sort(Me.lstAvailable)

            Me.lstAssigned.DataTextField = "Text"
            Me.lstAssigned.DataValueField = "Value"
            Me.lstAssigned.DataSource = ar2
            Me.lstAssigned.DataBind()

            Sort(Me.lstAssigned)
        End Sub

        Private Sub cmdAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAdd.Click
            Dim li As ListItem
            Dim Temp As New ArrayList 'avoids loop-within-loop collection change error

            For Each li In Me.lstAvailable.Items
                Temp.Add(li)
            Next

            ' The same ListItem instance moves to the other box and keeps Selected set to True.
            For Each li In Temp
                If (li.Selected = True) Then
                    Me.lstAvailable.Items.Remove(li)
                    Me.lstAssigned.Items.Add(li)
                End If
            Next

            ' Both selections are cleared so that moved items do not show as selected in their new
            ' box.
            Me.lstAvailable.ClearSelection()
            Me.lstAssigned.ClearSelection()

            Sort(Me.lstAssigned)
        End Sub

        Private Sub cmdRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRemove.Click
            Dim li As ListItem
            Dim Temp As New ArrayList 'avoids loop-within-loop collection change error

            For Each li In Me.lstAssigned.Items
                Temp.Add(li)
            Next

            For Each li In Temp
                If (li.Selected = True) Then
                    Me.lstAssigned.Items.Remove(li)
                    Me.lstAvailable.Items.Add(li)
                End If
            Next

            Me.lstAvailable.ClearSelection()
            Me.lstAssigned.ClearSelection()

            Sort(Me.lstAvailable)
        End Sub

        Private Sub cmdAddAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddAll.Click
            Dim li As ListItem

            ' The items are copied into the other box first, and only then is the source cleared.
            For Each li In Me.lstAvailable.Items
                Me.lstAssigned.Items.Add(li)
            Next

            Me.lstAvailable.Items.Clear()
            Me.lstAvailable.ClearSelection()
            Me.lstAssigned.ClearSelection()

            Sort(Me.lstAssigned)
        End Sub

        Private Sub cmdRemoveAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRemoveAll.Click
            Dim li As ListItem

            For Each li In Me.lstAssigned.Items
                Me.lstAvailable.Items.Add(li)
            Next

            Me.lstAssigned.Items.Clear()
            Me.lstAvailable.ClearSelection()
            Me.lstAssigned.ClearSelection()

            Sort(Me.lstAvailable)
        End Sub

        ''' <summary>
        ''' Copies the items out, sorts the copy, and refills the box in the new order. For example,
        ''' "beta", "Alpha", "gamma" become "Alpha", "beta", "gamma".
        ''' </summary>
        Private Sub Sort(ByVal ctlListBox As ListBox)
            Dim ar As New ArrayList
            Dim li As ListItem

            ' Place list items in ArrayList
            For Each li In ctlListBox.Items
                ar.Add(li)
            Next

            ' Sort list items according to comparison method
            ar.Sort(New ListItemComparer)

            ' Empty ListBox
            ctlListBox.Items.Clear()

            ' Add back elements from newly sorted ArrayList 
            For Each li In ar
                ctlListBox.Items.Add(li)
            Next
        End Sub

    End Class

    ''' <summary>
    ''' Orders ListItems by Text without regard to case. Arguments that are not ListItems make the
    ''' CType casts throw.
    ''' </summary>
    Public Class ListItemComparer
        Implements System.Collections.IComparer

        ' Must implement the Compare() method
        Public Function Compare(ByVal x As [Object], _
        ByVal y As [Object]) As Integer _
        Implements System.Collections.IComparer.Compare

            Dim xItem As ListItem = CType(x, ListItem)
            Dim yItem As ListItem = CType(y, ListItem)

            ' Compare the list items on Text property
            Dim caseInsensitiveComparer As New CaseInsensitiveComparer
            ' A new CaseInsensitiveComparer() compares using the current thread's culture.
            Return caseInsensitiveComparer.Compare( _
                xItem.Text, yItem.Text)
        End Function 'Compare

    End Class 'ListItemComparer
End Namespace
