' Opening, agreeing, deleting and cancelling on the page, through the host that ./test starts.
Public Class PageTests

    ' A browser: keeps the session cookie, follows redirects, posts the form back as __doPostBack does.
    Class Browser
        ''' <summary>
        ''' HttpClient's default handler keeps cookies and follows redirects. One Browser is
        ''' therefore one ASP.NET session, and a new Browser starts a new one.
        ''' </summary>
        ReadOnly Client As New HttpClient() With {.BaseAddress = New Uri("http://127.0.0.1:8080")}
        ''' <summary>
        ''' Page is the body of the last response. Address is the path and query where the redirects
        ''' ended.
        ''' </summary>
        Public Page, Address As String

        Sub Open(ByVal sPath As String)
            Take(Client.GetAsync(sPath).Result)
        End Sub

        Sub PostBack(ByVal sTarget As String, Optional ByVal bAgreed As Boolean = True)
            Dim fields As New Dictionary(Of String, String)
            ' Copies every hidden field named with two leading underscores, such as the view
            ' state, in its rendered name-id-value order. Each value is HTML-decoded because the
            ' markup encodes it.
            For Each field As Match In Regex.Matches(Page, "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
                fields(field.Groups(1).Value) = WebUtility.HtmlDecode(field.Groups(2).Value)
            Next
            ' __EVENTTARGET names the control that raised the postback, as __doPostBack would set
            ' it.
            fields("__EVENTTARGET") = sTarget
            ' A ticked checkbox posts "on"; leaving the field out is how an unticked box posts.
            If bAgreed Then fields("IAgreeCheckbox") = "on"
            Take(Client.PostAsync("/confirmdeletepasswordlist.aspx", New FormUrlEncodedContent(fields)).Result)
        End Sub

        Sub Take(ByVal response As HttpResponseMessage)
            Page = response.Content.ReadAsStringAsync().Result
            ' RequestMessage is the final request after any redirects, so a redirect to
            ' "/?ReturnUrl=..." shows up here.
            Address = response.RequestMessage.RequestUri.PathAndQuery
        End Sub

        Function Text(ByVal sID As String) As String
            ' Returns the text from the element with this id up to the next tag, or "" when no
            ' element matches.
            Return Regex.Match(Page, "id=""" + sID + """[^>]*>([^<]*)<").Groups(1).Value
        End Function

        Function DeleteButton() As String
            ' Only the opening tag is returned, so the assertions inspect its class and href
            ' attributes alone.
            Return Regex.Match(Page, "<a id=""DeleteButton""[^>]*>").Value
        End Function
    End Class

    Shared Function Query(ByVal sSQL As String, ByVal ParamArray values As Object()) As String
        Using connection As New SqlConnection("Data Source=127.0.0.1,1433;User ID=test;Password=test;Encrypt=False")
            connection.Open()
            Dim command As New SqlCommand(sSQL, connection)
            For i As Integer = 0 To values.Length - 1
                ' Values bind as @p0, @p1 and so on in order. Nothing becomes DBNull, which lets
                ' "WHERE @p1 IS NOT NULL" skip the site row.
                command.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            ' The first column of the first row is returned as a string, so the tests compare
            ' counts with "0" and "1".
            Return CStr(command.ExecuteScalar())
        End Using
    End Function

    ' Adds the list with one password, and with its site and icon when a site is named, then opens
    ' it through the start.
    Shared Function OpenList(ByVal id As Integer, ByVal sName As String, Optional ByVal sSite As String = Nothing) As Browser
        ' A site adds a SiteLocations row and puts the list under "\IT". Without one the list sits
        ' under "\". Each list gets exactly one password row.
        Query("INSERT INTO SiteLocations SELECT @p0, @p1 WHERE @p1 IS NOT NULL; INSERT INTO PasswordLists VALUES (@p0, @p0, @p2, @p3, @p4, @p5); INSERT INTO Passwords VALUES (@p0, @p0)",
              id, sSite, sName, "<i>list</i>", If(sSite Is Nothing, "\", "\IT"), If(sSite Is Nothing, Nothing, "server.png"))
        Dim browser As New Browser()
        ' start.ashx stores the ID in the session and redirects, so the browser ends on the
        ' confirm page.
        browser.Open("/start.ashx?PasswordListID=" & id)
        Return browser
    End Function

    Shared Function Count(ByVal sTable As String, ByVal id As Integer) As String
        ' sTable is joined into the SQL because a table name cannot be a parameter; only literal
        ' names are passed.
        Return Query("SELECT COUNT(*) FROM " + sTable + " WHERE PasswordListID = @p0", id)
    End Function

    <Fact>
    Sub Open_WithNoSessionIsSentToTheStart_AndAnUnknownListLeavesTheLabelsEmpty()
        Dim browser As New Browser()
        browser.Open("/confirmdeletepasswordlist.aspx")
        ' The first request starts a new session. UrlEncode writes "/" as the lowercase "%2f".
        Assert.Equal("/?ReturnUrl=%2fconfirmdeletepasswordlist.aspx", browser.Address)
        ' No list 900 was inserted.
        browser.Open("/start.ashx?PasswordListID=900")
        Assert.Equal("", browser.Text("SiteLocation") + browser.Text("PasswordList") + browser.Text("TreePath"))
    End Sub

    <Fact>
    Sub Open_ShowsTheListWithItsSiteAndIcon_DeleteDisabled()
        Dim browser As Browser = OpenList(901, "Servers", "London")
        Assert.Equal({"London", "Servers", "\IT\Servers", "&lt;i&gt;list&lt;/i&gt;"}, {browser.Text("SiteLocation"), browser.Text("PasswordList"), browser.Text("TreePath"), browser.Text("Description")})
        Assert.Contains("src=""/images/LookupImages/server.png""", browser.Page)
        ' A disabled link renders the aspNetDisabled class and no href.
        Assert.Contains("class=""aspNetDisabled stLink2_Disabled""", browser.DeleteButton())
        Assert.DoesNotContain("href", browser.DeleteButton())
    End Sub

    <Fact>
    Sub Open_AtTheRootWithNoSite_ShowsInternalTheDefaultIconAndEncodedMarkup()
        Dim browser As Browser = OpenList(902, "<b>Web</b>")
        Assert.Equal({"Internal", "&lt;b&gt;Web&lt;/b&gt;", "\&lt;b&gt;Web&lt;/b&gt;"}, {browser.Text("SiteLocation"), browser.Text("PasswordList"), browser.Text("TreePath")})
        Assert.Contains("src=""/images/bullet_key.png""", browser.Page)
    End Sub

    <Fact>
    Sub Agree_TickingEnablesDelete_UntickingDisablesIt()
        Dim browser As Browser = OpenList(904, "Switches")
        browser.PostBack("IAgreeCheckbox")
        Assert.Contains("class=""stLink2"" OnClick="""" href=""javascript:__doPostBack(", browser.DeleteButton())
        browser.PostBack("IAgreeCheckbox", False)
        Assert.Contains("class=""aspNetDisabled stLink2_Disabled""", browser.DeleteButton())
        Assert.DoesNotContain("href", browser.DeleteButton())
    End Sub

    <Fact>
    Sub Delete_RemovesTheListAndItsPasswords_AuditsAndAlerts_ThenSendsTheTopWindowHome()
        ' List 906 is a bystander: its password count must stay 1, so the delete touches only ID
        ' 905.
        OpenList(906, "Payroll")
        Dim browser As Browser = OpenList(905, "Finance", "London")
        browser.PostBack("IAgreeCheckbox")
        browser.PostBack("DeleteButton")
        Assert.Contains("top.document.location.href = '/';", browser.Page)
        Assert.Equal({"0", "0", "1", "1"}, {Count("PasswordLists", 905), Count("Passwords", 905), Count("Passwords", 906), Query("SELECT COUNT(*) FROM Auditing WHERE Description = @p0", "Finance")})
        ' The SMTP sink prints each line of the mail as a Python bytes literal, backslashes doubled.
        Assert.Contains("The Password List '\\IT\\Finance' has been deleted.", IO.File.ReadAllText(Environment.GetEnvironmentVariable("HOST_LOG")))
    End Sub

    <Fact>
    Sub Cancel_DeletesNothing_AndFromAdministrationCancelAndDeleteRedirectToAdminPasswords()
        Dim browser As Browser = OpenList(907, "Printers")
        browser.PostBack("CancelButton")
        Assert.Contains("top.document.location.href = '/';", browser.Page)
        Assert.Equal("1", Count("PasswordLists", 907))
        ' NavigatedFromAdministration=True makes both Cancel and Delete go to /admin/passwords
        ' instead of reloading the top window.
        browser.Open("/start.ashx?PasswordListID=907&NavigatedFromAdministration=True")
        browser.PostBack("CancelButton")
        Assert.Equal({"/admin/passwords", "1"}, {browser.Address, Count("PasswordLists", 907)})
        browser.Open("/start.ashx?PasswordListID=907&NavigatedFromAdministration=True")
        browser.PostBack("IAgreeCheckbox")
        browser.PostBack("DeleteButton")
        Assert.Equal({"/admin/passwords", "0"}, {browser.Address, Count("PasswordLists", 907)})
    End Sub

End Class
