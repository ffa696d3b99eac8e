' Lists the admin scripts the current user may run. On the first request it reads every
' *.Resources XML file in the module's Admin/Scripts folder, checks the file's Permission
' attribute against the user, and builds a Script entry from each allowed file's name, title and
' description. The entries are bound to a repeater. A file that cannot be read or lacks a required
' node is skipped, while a failure to read the folder itself is reported as a module load error.
Imports System.IO
Imports System.Xml

Imports DotNetNuke.Common
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Services.Exceptions

Imports DotNetNuke

Imports Welnovel.DNN.Modules.DMX.BusinessLogic

Namespace Controls.Admin

    Partial Public Class RunScript
        Inherits Framework.AdminPanel

        ''' <summary>
        ''' One row for the repeater: Key is the file name without extension, and Title and
        ''' Description come from the script's XML.
        ''' </summary>
        Public Structure Script

            Public Key As String
            Public Title As String
            Public Description As String

        End Structure

        Public Overrides ReadOnly Property RequiredPermission As String
            Get
                Return "DOCADMIN"
            End Get
        End Property

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            Try
                If Not IsPostBack Then
                    Dim scriptpath As New DirectoryInfo(Server.MapPath(ResolveUrl("~/DesktopModules/Welnovel/DMX/Admin/Scripts")))
                    Dim availableScripts As New ArrayList()
                    ' Each file is handled in its own Try, so one bad file only drops that entry
                    ' from the list.
                    For Each f As FileInfo In scriptpath.GetFiles("*.Resources")
                        Try
                            Dim doc As New XmlDocument()
                            doc.Load(f.FullName)
                            ' If the Permission attribute is missing, this node is Nothing and
                            ' reading InnerText below throws, which the inner Catch turns into a
                            ' skipped file.
                            Dim permissions As XmlNode = doc.DocumentElement.SelectSingleNode("/Script/@Permission")
                            Dim allowed As Boolean = False
                            ' The value "admin" needs god mode and "host" needs a super user. Any
                            ' other value is upper-cased and looked up in the user's application
                            ' permissions, with god mode also accepted.
                            If permissions.InnerText.ToLower = "admin" Then
                                allowed = User.IsInGodMode
                            ElseIf permissions.InnerText.ToLower = "host" Then
                                allowed = User.IsSuperUser
                            Else
                                allowed = User.ApplicationPermissions.Contains(permissions.InnerText.ToUpper) Or User.IsInGodMode
                            End If
                            If allowed Then
                                Dim s As Script
                                ' For example, Cleanup.Resources gets the key Cleanup.
                                s.Key = Path.GetFileNameWithoutExtension(f.Name)
                                s.Title = doc.DocumentElement.SelectSingleNode("/Script/@Title").InnerText
                                ' Description is a child element rather than an attribute; if
                                ' either node is absent, the file is dropped through the inner
                                ' Catch.
                                s.Description = doc.DocumentElement.SelectSingleNode("/Script/Description").InnerText
                                availableScripts.Add(s)
                            End If
                        Catch
                            'Do nothing.
                        End Try
                    Next
                    With rpScripts
                        .DataSource = availableScripts
                        .DataBind()
                    End With
                End If
            Catch ex As Exception
                ' Catches errors outside the per-file loop, such as a missing Scripts folder, and
                ' reports them through DNN's module load handling.
                Exceptions.ProcessModuleLoadException(Me, ex)
            End Try

        End Sub

        Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
            Response.Redirect(NavigateURL(), False)
        End Sub

    End Class

End Namespace
