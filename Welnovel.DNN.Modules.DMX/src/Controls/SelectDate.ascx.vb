' Provides a date picker with a linked popup calendar, an optional HH:mm time box, a clear cell
' and an optional required validator. On postback Page_Load reads the posted date into
' _selectedDate, and Page_PreRender pushes that value back into both controls and sets up
' visibility, client handlers and validation. SelectedDate joins the picker's date with the time
' box, and MinDate and MaxDate constrain both date controls.
Option Strict On
Option Explicit On

Imports System.Web.UI
Imports Welnovel.DNN.Modules.DMX.Framework
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Web.Client
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports System.Text
Imports ComponentArt.Web.UI
Namespace Controls
Partial Public Class SelectDate
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Holds the last posted or assigned date. Page_PreRender uses it to refill the controls.
    ''' </summary>
    Private _selectedDate As Date
    Private _qId As String
    Private _showTime As Boolean = False
    Public LocalResourceFile As String = "~/DesktopModules/Welnovel/DMX/Controls/App_LocalResources/SelectDate"

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        If IsPostBack Then
            Try
                ' The picker posts its selection in a field named after its client id plus
                ' "_selecteddates". A value that fails to parse is ignored and leaves
                ' _selectedDate unchanged.
                _selectedDate = Date.Parse(Request.Params(datePicker.ClientID & "_selecteddates"))
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.PreRender
        tcTime.Visible = _showTime
        ' _required is the backing field of the auto-implemented Required property, so a required
        ' date hides the clear option.
        tcClear.Visible = Not _required

        ' Comparing with Nothing tests for the default Date, meaning no date was posted or
        ' assigned, and in that case the time box resets to 00:00.
        If _selectedDate <> Nothing Then
            datePicker.SelectedDate = _selectedDate
            datePopup.SelectedDate = _selectedDate
            txtTime.Text = _selectedDate.ToString("HH:mm")
        Else
            txtTime.Text = "00:00"
        End If


        If _showTime Then
            ' The clear handler gets the picker's client object and, when time is shown, the time
            ' box so both can be reset.
            tcClear.Attributes.Add("onclick", "ClearDateAndTime(" & datePicker.ClientObjectId & ", " & txtTime.ClientID & ")")
            valTime.ErrorMessage = Localization.GetString("Error.ValidTime", LocalResourceFile)
        Else
            tcClear.Attributes.Add("onclick", "ClearDate(" & datePicker.ClientObjectId & ")")
        End If

        If Required Then
            reqDate.ClientValidationFunction = "CheckDateReq_" & datePopup.ClientObjectId
            reqDate.ErrorMessage = Localization.GetString("Required.Error", LocalResourceFile)
        Else
            'DNN ASP.net version does not like having an en empty error message when validation is not enabled.
            Me.reqDate.Enabled = False
        End If

        ' Registering with a fixed type and key means the helper functions are emitted once per
        ' page, even when several SelectDate controls are present.
        Page.ClientScript.RegisterClientScriptBlock(GetType(String), "DMXDatePickers", ClientScript(), True)
    End Sub

    ''' <summary>
    ''' Picker and calendar selection handlers copy each new date to their associated partner, so
    ''' the two stay in step. The button handlers toggle the popup and cancel the mouse-up while it
    ''' is showing.
    ''' </summary>
    Private Function ClientScript() As String
        Dim strScript As New StringBuilder

        strScript.Append("function Picker_OnSelectionChanged(picker) ")
        strScript.Append("{picker.AssociatedCalendar.SetSelectedDate(picker.GetSelectedDate());}" & vbCrLf)

        strScript.Append("function Calendar_OnSelectionChanged(calendar) ")
        strScript.Append("{calendar.AssociatedPicker.SetSelectedDate(calendar.GetSelectedDate());}" & vbCrLf)

        strScript.Append("function Button_OnClick(alignElement, calendar) ")
        strScript.Append("{if (calendar.PopUpObjectShowing) {calendar.Hide();} else {calendar.Show(alignElement);}}" & vbCrLf)

        strScript.Append("function Button_OnMouseUp(calendar) ")
        strScript.Append("{if (calendar.PopUpObjectShowing) {event.cancelBubble=true;event.returnValue=false;return false;} else {return true;}}" & vbCrLf)

        strScript.Append("function ClearDate(picker) ")
        strScript.Append("{picker.ClearSelectedDate();}" & vbCrLf)

        strScript.Append("function ClearDateAndTime(picker, timebox) ")
        strScript.Append("{picker.ClearSelectedDate();timebox.value='00:00'}" & vbCrLf)

        Return strScript.ToString
    End Function

    Public Property Required() As Boolean = False
    Public Property ShowTime() As Boolean
        Get
            Return _showTime
        End Get

        Set(ByVal Value As Boolean)
            _showTime = Value
        End Set

    End Property

    ''' <summary>
    ''' Limits are applied to both picker and popup so they enforce the same range.
    ''' </summary>
    Public WriteOnly Property MaxDate() As Date
        Set(ByVal Value As Date)
            datePicker.MaxDate = Value
            datePopup.MaxDate = Value
        End Set
    End Property

    Public WriteOnly Property MinDate() As Date
        Set(ByVal Value As Date)
            datePicker.MinDate = Value
            datePopup.MinDate = Value
        End Set
    End Property


    Public Property SelectedDate() As Date
        Get
            Dim timeVal As String
            Dim selDate As Date
            If _showTime Then
                timeVal = txtTime.Text.Trim
                If timeVal = "" Then timeVal = "00:00"
                ' Builds text such as "yyyy-MM-dd 14:30:00" from the picker date and the trimmed
                ' time, treating an empty time as midnight. Time text that does not parse makes
                ' Date.Parse throw.
                selDate = Date.Parse(datePicker.SelectedDate.ToString("yyyy-MM-dd ") + timeVal + ":00")
            Else
                selDate = datePicker.SelectedDate.Date
            End If

            Return selDate
        End Get

        Set(ByVal Value As Date)
            ' If assigning the value to the controls throws, both are set to the current time
            ' instead and _selectedDate is left as it was.
            Try
                If _showTime Then
                    txtTime.Text = Value.ToString("HH:mm")
                End If
                datePicker.SelectedDate = Value
                datePopup.SelectedDate = Value

                _selectedDate = Value
            Catch ex As Exception
                datePicker.SelectedDate = Now()
                datePopup.SelectedDate = Now()
            End Try
        End Set
    End Property

    Public Property QId() As String
        Get
            Return _qId
        End Get
        Set(ByVal Value As String)
            _qId = Value
        End Set
    End Property


End Class
End Namespace
