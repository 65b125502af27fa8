' The jobs of the setup pages, over HTTP against the site as start.sh serves it, on an empty database.
Public Class PagesTests
    ''' <summary>
    ''' The tests assume the site is already served at this address; nothing here starts it.
    ''' </summary>
    Private Const Site As String = "http://127.0.0.1:8080/"
    ''' <summary>
    ''' Read from the test output folder; First throws if the DBPrefix or BraleMex entry is missing.
    ''' </summary>
    Private Shared ReadOnly Config As XDocument = XDocument.Load(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "web.config"))
    Private Shared ReadOnly Prefix As String = Config...<add>.First(Function(Setting) Setting.@key = "DBPrefix").@value
    Private Shared ReadOnly ConnectionString As String = Config...<add>.First(Function(Setting) Setting.@name = "BraleMex").@connectionString

    ''' <summary>
    ''' Each statement gets its own connection, opened and disposed here, so nothing stays open
    ''' between test steps.
    ''' </summary>
    Private Shared Sub Run(ByVal SQL As String)
        Using Connection As New OdbcConnection(ConnectionString)
            Connection.Open()
            Call New OdbcCommand(SQL, Connection).ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Function GetPage(ByVal Page As String) As String
        ' A fresh WebClient per request, so no cookies or state carry over between calls.
        Return New WebClient().DownloadString(Site & Page)
    End Function

    ' Posts the fields back with the hidden state fields of the page last shown.
    Private Shared Function PostBack(ByVal Html As String, ByVal Fields As NameValueCollection) As String
        ' Captures fields such as __VIEWSTATE whose attributes appear in the order name, id,
        ' value; each overwrites any caller field of the same name.
        For Each Hidden As Match In Regex.Matches(Html, "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            Fields(Hidden.Groups(1).Value) = Hidden.Groups(2).Value
        Next
        ' Always posts to setup.aspx, as a form-encoded POST, whatever page the Html came from.
        Return Encoding.UTF8.GetString(New WebClient().UploadValues(Site & "setup.aspx", Fields))
    End Function

    <Fact> Public Sub SetupShowsTheFormUntilTheSettingsTableExists()
        Assert.Contains("id=""InformationPanel""", GetPage("setup.aspx"))
        ' A single-column settings table is enough for the page to report an existing install;
        ' Finally drops it so later tests again see an empty database.
        Run("CREATE TABLE " & Prefix & "_SETTINGS (ID INT)")
        Try
            Dim Html As String = GetPage("setup.aspx")
            Assert.Contains("You have already installed your database.", Html)
            Assert.Contains("<a href=""setup-update.aspx"">", Html)
            Assert.DoesNotContain("InformationPanel", Html)
        Finally
            Run("DROP TABLE " & Prefix & "_SETTINGS")
        End Try
    End Sub

    <Fact> Public Sub InformationThenTemplateBringTheFinalOptions()
        Dim Html As String = PostBack(GetPage("setup.aspx"), New NameValueCollection From {
            {"AdminUsername", "O'Neil"}, {"AdminPassword", "secret"}, {"AdminEmail", "admin@example.com"},
            {"ForumTitle", "It's a forum"}, {"WebSiteURL", "http://localhost/"}, {"InformationButton", "Next"}})
        Assert.Contains("id=""TemplatePanel""", Html)
        Assert.DoesNotContain("InformationPanel", Html)
        ' Posting the template choice with the hidden fields of the template page moves the form
        ' on to the final options.
        Html = PostBack(Html, New NameValueCollection From {{"ClassicTemplate", "Classic"}})
        Assert.Contains("id=""FinalOptionsPanel""", Html)
        Assert.Contains("id=""CharacterEncoding""", Html)
        Assert.DoesNotContain("TemplatePanel", Html)
    End Sub

    <Fact> Public Sub UpdateFindsTheNewestInstalledVersion()
        Assert.Contains("You have not run the full installation yet.", GetPage("setup-update.aspx"))
        ' A version table with only the TITLE and AVATAR_SIZE columns must leave the string 3.1 in
        ' the page's view state, which is decoded from base64 below.
        Run("CREATE TABLE " & Prefix & "_VERSION (" & Prefix & "_TITLE INT, " & Prefix & "_AVATAR_SIZE INT)")
        Try
            Dim Html As String = GetPage("setup-update.aspx")
            Assert.Contains("id=""Submit""", Html)
            Dim ViewState As String = Regex.Match(Html, "__VIEWSTATE"" value=""([^""]*)").Groups(1).Value
            Assert.Contains("3.1", Encoding.UTF8.GetString(Convert.FromBase64String(ViewState)))
            ' Adding these six columns must make the page see version 3.2 as installed.
            For Each Column As String In {"SPAM_FILTER", "TEMPLATE_NAME", "MARGIN_SIDE", "MEMBER_VALIDATION", "MEMBER_PHOTOSIZE", "TOPICS_FONTCOLOR"}
                Run("ALTER TABLE " & Prefix & "_VERSION ADD " & Prefix & "_" & Column & " INT")
            Next
            Assert.Contains("You have already installed version 3.2.", GetPage("setup-update.aspx"))
        Finally
            Run("DROP TABLE " & Prefix & "_VERSION")
        End Try
    End Sub
End Class

' The rules that the information form rests on.
Public Class FunctionsTests
    <Fact> Public Sub RepairStringDoublesQuotesAndEncodesMarkupInModeOne()
        Assert.Equal("<b>It''s</b>", Global.BraleMex.Global.Functions.RepairString("<b>It's</b>", 0))
        Assert.Equal("&lt;b&gt;Tom&lt;/b&gt;", Global.BraleMex.Global.Functions.RepairString("<b>Tom</b>", 1))
        ' Removing every doubled quote must leave no single one, so each apostrophe was doubled.
        Assert.DoesNotContain("'", Global.BraleMex.Global.Functions.RepairString("O'Neil", 1).Replace("''", ""))
    End Sub

    <Fact> Public Sub EncryptGivesTheSameHashForTheSamePasswordOnly()
        Dim Hash As String = Global.BraleMex.Global.Functions.Encrypt("secret")
        Assert.Equal(Hash, Global.BraleMex.Global.Functions.Encrypt("secret"))
        Assert.NotEqual(Hash, Global.BraleMex.Global.Functions.Encrypt("secret2"))
        ' The hex digest must not contain the plain password.
        Assert.DoesNotContain("secret", Hash)
    End Sub
End Class
