Imports System.Web.UI.WebControls

Namespace UI.WebControls

    ''' <summary>A block of the details pane that holds further controls (a div).</summary>
    Public Class DMXPanel
        Inherits Panel
    End Class

End Namespace
