Imports System.Web
Imports System.Web.Mail
Imports System.IO
Imports System.IO.Compression
Imports System.Xml.XPath
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Web.Caching
Imports System.Reflection
Imports System.Web.UI
Imports System.Web.UI.WebControls


Namespace UI

''' ----------------------------------------------------------------------------- 
''' <summary> 
''' Intercepts script module execution so that script code can directly write to the HTTP response output. 
''' </summary> 
''' ----------------------------------------------------------------------------- 
Public Class ScriptPage
    Inherits PageBase

#Region " Private Members "
    Private scriptTimeOut As Integer
#End Region

#Region " Public Methods "
    ''' ----------------------------------------------------------------------------- 
    ''' <summary> 
    ''' Starts a script transaction 
    ''' </summary> 
    ''' <remarks> 
    ''' StartScript reads the HTML that will be sent to the browser  
    ''' before the output from the script.  Then it outputs the HTML so that 
    ''' the script can then add to it. 
    ''' </remarks> 
    ''' ----------------------------------------------------------------------------- 
    Public Sub StartScript()
        StartScript("")
    End Sub

    ''' <summary>
    ''' Long-running admin output. The timeout raised here stays in force until EndScript runs on
    ''' this same instance.
    ''' </summary>
    Public Sub StartScript(ByVal HeadTags As String)
        Dim templateReader As StreamReader

        Response.Clear()

        'Start the global timer (for displaying upgrade text to developers) 
        DotNetNuke.Services.Upgrade.Upgrade.StartTimer()

        'Save and set System timeout to MaxValue 
        scriptTimeOut = Server.ScriptTimeout

        ' Output may be cached on the server but not by browsers or proxies.
        Response.Cache.SetCacheability(HttpCacheability.Server)
        ' Stops long scripts from being cut off mid-run.
        Server.ScriptTimeout = Int32.MaxValue

        'Read in HTML of the script template 
        templateReader = File.OpenText(HttpContext.Current.Server.MapPath("~/DesktopModules/Welnovel/DMX/Admin/Welnovel.htm"))
        Dim ScriptOutput As String = templateReader.ReadToEnd
        ' The template's [HEAD] placeholder receives the extra head markup. The parameterless
        ' overload passes "".
        ScriptOutput = ScriptOutput.Replace("[HEAD]", HeadTags)
        ' The logo is appended after the whole template, so the template is expected to leave its
        ' body open.
        ScriptOutput &= String.Format("<img src=""{0}logo.gif"" border=""0"" alt=""Welnovel"" /><br />", ResolveUrl("~/DesktopModules/Welnovel/DMX/Admin/"))
        templateReader.Close()

        'Output HTML up to banner and return message 

        Response.Write(ScriptOutput)
    End Sub

    ''' <summary>
    ''' Only valid after StartScript. Without it, the saved value is the field's default of 0.
    ''' </summary>
    Public Sub EndScript()
        'Restore original system timeout 
        Server.ScriptTimeout = scriptTimeOut

    End Sub
#End Region

End Class

End Namespace
