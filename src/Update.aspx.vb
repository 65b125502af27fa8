' Works out which schema version is installed and offers the matching upgrade. On first load only,
' it runs a fixed series of catalog queries, each looking for one marker column name under the
' table prefix. Every match overwrites the detected version, so the last matching probe decides
' the result. The result then chooses between an "already current" message, a "not installed"
' message, or the upgrade form with the version attached to its submit button.
Imports System.Data.Odbc
Imports System.Web.UI.WebControls

Partial Public Class Update
	Inherits System.Web.UI.Page

	Public SetupForm As Panel
	Public MessagePanel As Panel
	Public Message As Label
	Public Submit As Button

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)

		' Detection runs only on the first request, so a postback from the submit button keeps the
		' state already shown.
		If Not Page.IsPostBack Then
			Dim NameColumn As String = ""
			Dim CatalogFilter As String = ""
			' MySQL is probed through information_schema.columns, restricted to the current
			' schema. Other databases use syscolumns. Both filters end in "=", so the quoted
			' marker name appended later completes the WHERE clause.
			If Global.BraleMex.Global.Database.DBType = "MySQL" Then
				NameColumn = "column_name"
				CatalogFilter = "information_schema.columns WHERE table_schema = '" & Global.BraleMex.Global.Database.GetDBName() & "' AND column_name ="
			Else
				NameColumn = "NAME"
				CatalogFilter = "syscolumns WHERE NAME ="
			End If

			' The "-1" value is kept when no marker is found, which means a full install has not
			' been run.
			Dim CurrentVersion As String = "-1"
			Try

				' For example, with prefix "forum" on MySQL this reads "... AND column_name =
				' 'forum_TITLE'". A row found means at least version 1.1.
				Dim sqlSel As String = "SELECT " & NameColumn & " FROM " & CatalogFilter & " '" & Global.BraleMex.Global.Database.DBPrefix & "_TITLE'"
				Dim Reader As OdbcDataReader = Global.BraleMex.Global.Database.Read(sqlSel, CommandBehavior.Default)
				If Reader.HasRows Then
					CurrentVersion = "1.1"
				End If
				Reader.Close()

				' The probes must stay in ascending version order. If _TITLE through _AVATAR_SIZE
				' exist but _TOPICS_FONTCOLOR does not, the result is "3.1".
				sqlSel = "SELECT " & NameColumn & " FROM " & CatalogFilter & " '" & Global.BraleMex.Global.Database.DBPrefix & "_SPAM_FILTER'"
				Reader = Global.BraleMex.Global.Database.Read(sqlSel, CommandBehavior.Default)
				If Reader.HasRows Then
					CurrentVersion = "1.2"
				End If
				Reader.Close()

				sqlSel = "SELECT " & NameColumn & " FROM " & CatalogFilter & " '" & Global.BraleMex.Global.Database.DBPrefix & "_TEMPLATE_NAME'"
				Reader = Global.BraleMex.Global.Database.Read(sqlSel, CommandBehavior.Default)
				If Reader.HasRows Then
					CurrentVersion = "1.3"
				End If
				Reader.Close()

				sqlSel = "SELECT " & NameColumn & " FROM " & CatalogFilter & " '" & Global.BraleMex.Global.Database.DBPrefix & "_MARGIN_SIDE'"
				Reader = Global.BraleMex.Global.Database.Read(sqlSel, CommandBehavior.Default)
				If Reader.HasRows Then
					CurrentVersion = "2.0"
				End If
				Reader.Close()

				sqlSel = "SELECT " & NameColumn & " FROM " & CatalogFilter & " '" & Global.BraleMex.Global.Database.DBPrefix & "_MEMBER_VALIDATION'"
				Reader = Global.BraleMex.Global.Database.Read(sqlSel, CommandBehavior.Default)
				If Reader.HasRows Then
					CurrentVersion = "2.2"
				End If
				Reader.Close()

				sqlSel = "SELECT " & NameColumn & " FROM " & CatalogFilter & " '" & Global.BraleMex.Global.Database.DBPrefix & "_MEMBER_PHOTOSIZE'"
				Reader = Global.BraleMex.Global.Database.Read(sqlSel, CommandBehavior.Default)
				If Reader.HasRows Then
					CurrentVersion = "3.0"
				End If
				Reader.Close()

				sqlSel = "SELECT " & NameColumn & " FROM " & CatalogFilter & " '" & Global.BraleMex.Global.Database.DBPrefix & "_AVATAR_SIZE'"
				Reader = Global.BraleMex.Global.Database.Read(sqlSel, CommandBehavior.Default)
				If Reader.HasRows Then
					CurrentVersion = "3.1"
				End If
				Reader.Close()

				sqlSel = "SELECT " & NameColumn & " FROM " & CatalogFilter & " '" & Global.BraleMex.Global.Database.DBPrefix & "_TOPICS_FONTCOLOR'"
				Reader = Global.BraleMex.Global.Database.Read(sqlSel, CommandBehavior.Default)
				If Reader.HasRows Then
					CurrentVersion = "3.2"
				End If
				Reader.Close()

				If CurrentVersion = "3.2" Then
					SetupForm.Visible = False
					MessagePanel.Visible = True
					Message.Text = "You have already installed version 3.2.  Please delete this file from your server for security."
				ElseIf CurrentVersion = "-1" Then
					SetupForm.Visible = False
					MessagePanel.Visible = True
					Message.Text = "You have not run the full installation yet.  <a href=""setup.aspx"">Click Here</a> to install the latest version."
				Else
					' The detected version travels with the button, so the click handler knows
					' where to start upgrading.
					Submit.CommandArgument = CurrentVersion
					SetupForm.Visible = True
				End If

			Catch ex As System.Data.Odbc.OdbcException
				' The ODBC catch must come before the general Exception catch, or it would never
				' be reached.
				MessagePanel.Visible = True
				Message.Text = "<b>ERROR:</b> There was a SQL error during setup.  View the error message below and then <a href=""setup.aspx"">Click Here</a> to try again.<br /><br />" & ex.ToString
			Catch ex As Exception
				MessagePanel.Visible = True
				Message.Text = "<b>ERROR:</b> There was an error during setup.  View the error message below and then <a href=""setup.aspx"">Click Here</a> to try again.<br /><br />" & ex.ToString
			End Try

		End If

	End Sub

End Class
