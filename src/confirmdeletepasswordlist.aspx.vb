' Shows a confirmation page before a password list is deleted. On the first request it loads that
' list's name, description, site and tree path for the ID held in session key
' DeletePL_PasswordListID. It keeps the delete link disabled until the agreement checkbox is
' ticked. PopulateFields saves the list name and combined tree path back into session.
' DeleteButton_Click later reads those values, so it depends on the first load having found the
' row. Both the delete and cancel buttons finish with the same navigation.
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web
Imports Passwordstate

Public Class passwords_shared_confirmdeletepasswordlist
    Inherits System.Web.UI.Page

    Protected WithEvents litHead As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents RadScriptManager1 As Global.Telerik.Web.UI.RadScriptManager
    Protected WithEvents RadAjaxManager1 As Global.Telerik.Web.UI.RadAjaxManager
    Protected WithEvents Image2 As Global.System.Web.UI.WebControls.Image
    Protected WithEvents Label12 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents SitesImage As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents SiteLocation As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents PasswordListImage As Global.System.Web.UI.WebControls.Image
    Protected WithEvents PasswordList As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents TreePath As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label3 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Description As Global.System.Web.UI.WebControls.Label
    Protected WithEvents IAgreeCheckbox As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents DeleteButton As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents CancelButton As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Postbacks skip this block, so the labels and session values are filled only once per
        ' visit.
        If Page.IsPostBack = False Then
            Me.litHead.Text = Environment.NewLine + Common.ReturnCSSStyling()

            Common.QuerySessionStatus(Page.Request.Url.AbsolutePath)

            ' The link starts in the same disabled state that unticking the checkbox restores, and
            ' only the checkbox handler enables it.
            DeleteButton.Enabled = False
            DeleteButton.OnClientClick = Nothing
            DeleteButton.CssClass = "stLink2_Disabled"

            PopulateFields()
        End If

    End Sub

    Protected Sub IAgreeCheckbox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles IAgreeCheckbox.CheckedChanged

        ' Ticking the box enables and restyles the link, while unticking reverts it, so a deletion
        ' always requires an explicit agreement.
        If IAgreeCheckbox.Checked = True Then
            DeleteButton.Enabled = True
            ' Blanks any client-side OnClick attribute, so the enabled link simply posts back to
            ' DeleteButton_Click.
            DeleteButton.Attributes.Item("OnClick") = ""
            DeleteButton.CssClass = "stLink2"
        Else
            DeleteButton.Enabled = False
            DeleteButton.OnClientClick = Nothing
            DeleteButton.CssClass = "stLink2_Disabled"
        End If

    End Sub

    ''' <summary>
    ''' Reads one password list by the ID in session, fills the labels and stores the name and
    ''' combined path in session for the delete handler.
    ''' </summary>
    Sub PopulateFields()

        Dim sSQL As String = ""
        Dim sSiteLocation As String = ""
        Dim sIconPath As String = "/images/"

        Using SQLConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            SQLConnection.Open()

            Dim command As SqlCommand

            sSQL = "SELECT PasswordLists.PasswordList, PasswordLists.Description, PasswordLists.TreePath, PasswordLists.ImageFileName, SiteLocations.SiteLocation "
            sSQL &= "FROM [PasswordLists] "
            sSQL &= "LEFT OUTER JOIN [SiteLocations] ON SiteLocations.SiteID = PasswordLists.SiteID "
            sSQL &= "WHERE (PasswordLists.PasswordListID = @PasswordListID) "

            command = New SqlCommand(sSQL, SQLConnection)

            command.Parameters.AddWithValue("@PasswordListID", Session("DeletePL_PasswordListID"))

            Dim reader As SqlDataReader = command.ExecuteReader

            If reader.HasRows Then

                ' The ID filter should match one row; if several came back the last would win, and
                ' with no rows the labels and session keys stay untouched.
                While reader.Read

                    ' The left outer join gives a null site when the list has no matching site,
                    ' and ToString turns that null into "", which is shown as "Internal".
                    If reader("SiteLocation").ToString() = "" Then
                        sSiteLocation = "Internal"
                    Else
                        sSiteLocation = reader("SiteLocation").ToString()
                    End If

                    ' Lists without an image file name get the default key icon instead of one
                    ' from LookupImages.
                    If reader("ImageFileName").ToString() = "" Then
                        PasswordListImage.ImageUrl = sIconPath + "bullet_key.png"
                    Else
                        PasswordListImage.ImageUrl = sIconPath + "LookupImages/" + reader("ImageFileName").ToString()
                    End If

                    ' Label text is rendered without encoding, so database values are HTML-encoded
                    ' first.
                    SiteLocation.Text = (HttpUtility.HtmlEncode(sSiteLocation))
                    PasswordList.Text = (HttpUtility.HtmlEncode(reader("PasswordList").ToString()))
                    Description.Text = (HttpUtility.HtmlEncode(reader("Description").ToString()))

                    Dim sTreePath As String = ""

                    ' This avoids a doubled separator at the root, e.g. "\" with list "Web" gives
                    ' "\Web", while "\Infra" gives "\Infra\Web".
                    If reader("TreePath").ToString() = "\" Then
                        sTreePath = reader("TreePath").ToString() + reader("PasswordList").ToString()
                    Else
                        sTreePath = reader("TreePath").ToString() + "\" + reader("PasswordList").ToString()
                    End If

                    TreePath.Text = (HttpUtility.HtmlEncode(sTreePath))

                    ' DeleteButton_Click reads these keys, so they must be set here before any
                    ' deletion.
                    Session("DeletePL_PasswordList") = reader("PasswordList").ToString()
                    Session("DeletePL_CombinedTreePath") = sTreePath

                End While

            End If

            reader.Dispose()

        End Using

    End Sub

    ''' <summary>
    ''' The alert uses the combined path captured at load. The delete call then uses the session ID
    ''' and name, and both run before the page navigates away.
    ''' </summary>
    Private Sub DeleteButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DeleteButton.Click

        ' Send Alert Emails if necessary
        Email.AlertPasswordListDeleted(CStr(Session("DeletePL_CombinedTreePath")))

        ' Delete from the Database
        Passwordstate.PasswordList.DeletePasswordList(CInt(Session("DeletePL_PasswordListID")), CStr(Session("DeletePL_PasswordList")))

        ' Admin visitors get a server redirect. Everyone else gets a startup script that sends the
        ' top-level window to the site root, which replaces any frame hosting this page.
        If Session("NavigatedFromAdministration") = True Then
            Response.Redirect("/admin/passwords")    ' Refresh the current Admin Passwords page
        Else
            Dim strScript As String = "top.document.location.href = '/';"
            System.Web.UI.ScriptManager.RegisterStartupScript(Me, Me.GetType(), "runJavaScript", strScript, True)
        End If

    End Sub

    ''' <summary>
    ''' Cancel deletes nothing and navigates exactly as a completed delete does.
    ''' </summary>
    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CancelButton.Click

        If Session("NavigatedFromAdministration") = True Then
            Response.Redirect("/admin/passwords")    ' Refresh the current Admin Passwords page
        Else
            Dim strScript As String = "top.document.location.href = '/';"
            System.Web.UI.ScriptManager.RegisterStartupScript(Me, Me.GetType(), "runJavaScript", strScript, True)
        End If

    End Sub

End Class
