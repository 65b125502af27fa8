Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Public Class SQLSetup : Inherits Page

    ''' <summary>
    ''' Input controls for the administrator account and forum details collected on the first step,
    ''' plus the installation, template and encoding drop-down lists.
    ''' </summary>
    Public AdminUsername As TextBox
    Public AdminPassword As TextBox
    Public AdminEmail As TextBox
    Public ForumTitle As TextBox
    Public WebSiteURL As TextBox
    Public InstallationType As DropDownList
    Public InstallAllTemplates As DropDownList
    Public CharacterEncoding As DropDownList

    ''' <summary>
    ''' Panels act as wizard steps, and only the page code toggles which one is visible;
    ''' MessagePanel with Message reports an earlier installation or an error.
    ''' </summary>
    Public InformationPanel As Panel
    Public TemplatePanel As Panel
    Public FinalOptionsPanel As Panel
    Public MessagePanel As Panel
    Public Message As Label

#Region "Check For Previous Installation"
    ''' <summary>
    ''' Runs only on the first request, not on postbacks, and decides whether to show the setup form
    ''' by looking for the prefixed SETTINGS table in the database catalog.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs)
        If Not Page.IsPostBack Then
            Dim NameColumn As String = ""
            Dim CatalogFilter As String = ""

            ' With MySQL and prefix P the query becomes SELECT table_name FROM
            ' information_schema.tables filtered on the current database name and table_name
            ' 'P_SETTINGS'; any other DBType searches sysobjects by NAME instead.
            If BraleMex.Global.Database.DBType = "MySQL" Then
                NameColumn = "table_name"
                CatalogFilter = "information_schema.tables WHERE table_schema = '" & BraleMex.Global.Database.GetDBName() & "' AND table_name = '" & BraleMex.Global.Database.DBPrefix & "_SETTINGS'"
            Else
                NameColumn = "NAME"
                CatalogFilter = "sysobjects WHERE NAME = '" & BraleMex.Global.Database.DBPrefix & "_SETTINGS'"
            End If

            Try
                Dim TestResult As OdbcDataReader = BraleMex.Global.Database.Read("SELECT " & NameColumn & " FROM " & CatalogFilter, CommandBehavior.Default)

                ' A returned row means the settings table already exists, so the form stays hidden
                ' and the message panel takes over.
                If TestResult.HasRows Then
                    InformationPanel.Visible = False
                    MessagePanel.Visible = True
                    Message.Text = "You have already installed your database.  Please delete this file from your server for security." & _
                        "<br /><br />" & _
                        "If you are attempting to update your forums to the latest version, <a href=""setup-update.aspx"">click here</a>."
                Else
                    InformationPanel.Visible = True
                End If

                TestResult.Close()
            Catch ex As OdbcException
                ' OdbcException is caught before the general Exception so database failures get
                ' their own wording; both show the full exception text and a link to reload setup.
                MessagePanel.Visible = True
                Message.Text = "<b>ERROR:</b> There was a SQL error during setup.  View the error message below and then <a href=""setup.aspx"">Click Here</a> to try again." & _
                    "<br /><br />" & _
                    ex.ToString
            Catch ex As Exception
                MessagePanel.Visible = True
                Message.Text = "<b>ERROR:</b> There was an error during setup.  View the error message below and then <a href=""setup.aspx"">Click Here</a> to try again." & _
                    "<br /><br />" & _
                    ex.ToString
            End Try
        End If
    End Sub
#End Region

#Region "Submit Information"

    ''' <summary>
    ''' Moves from the information step to the template step, keeping the entries in Application
    ''' state, which later steps read back.
    ''' </summary>
    Public Sub SubmitInformation(ByVal sender As Object, ByVal e As EventArgs)
        InformationPanel.Visible = False
        TemplatePanel.Visible = True

        ' Username is passed through RepairString with mode 1, title and URL with mode 0, the
        ' email is kept as typed, and the password is stored only after Encrypt.
        Application("AdminUsername") = BraleMex.Global.Functions.RepairString(AdminUsername.Text, 1)
        Application("AdminPassword") = BraleMex.Global.Functions.Encrypt(AdminPassword.Text)
        Application("AdminEmail") = AdminEmail.Text
        Application("ForumTitle") = BraleMex.Global.Functions.RepairString(ForumTitle.Text, 0)
        Application("WebSiteURL") = BraleMex.Global.Functions.RepairString(WebSiteURL.Text, 0)
    End Sub

#End Region

#Region "Send Template"
    Public Sub SubmitTemplate(ByVal sender As Object, ByVal e As EventArgs)
        TemplatePanel.Visible = False
        FinalOptionsPanel.Visible = True

        Application("AdminUsername") = Application("AdminUsername")
        Application("AdminPassword") = Application("AdminPassword")
        Application("AdminEmail") = Application("AdminEmail")
        Application("ForumTitle") = Application("ForumTitle")
        Application("WebSiteURL") = Application("WebSiteURL")

        ' sender is an Object, so CommandArgument is resolved at run time; the raising control
        ' must expose that property, as a Button does.
        Application("DefaultTemplate") = sender.CommandArgument
    End Sub
#End Region
End Class
