Namespace Global.BraleMex.Global

    Public Class Database
        Public Shared DBType As String = ConfigurationManager.AppSettings("DBType")
        Public Shared DBPrefix As String = ConfigurationManager.AppSettings("DBPrefix")
        Private Shared ConnectionString As String = ConfigurationManager.ConnectionStrings("BraleMex").ConnectionString

        Public Shared Function GetDBName() As String
            ' Returns the Database keyword of the configured connection string, parsed without
            ' connecting.
            Return New OdbcConnectionStringBuilder(ConnectionString).Item("Database")
        End Function

        ' The connection closes when the caller closes the reader.
        Public Shared Function Read(ByVal SQL As String, ByVal Behavior As CommandBehavior) As OdbcDataReader
            Dim Connection As New OdbcConnection(ConnectionString)
            ' Open sits outside the Try, so a failed open has nothing to close.
            Connection.Open()
            Try
                ' CloseConnection is added to the caller's behaviour; it applies only once a
                ' reader exists, so the Catch closes the connection if the command fails.
                Return New OdbcCommand(SQL, Connection).ExecuteReader(Behavior Or CommandBehavior.CloseConnection)
            Catch
                Connection.Close()
                Throw
            End Try
        End Function
    End Class

    Public Class Functions
        ' Doubles single quotes for string-built SQL; mode 1 also HTML-encodes the text.
        Public Shared Function RepairString(ByVal Text As String, ByVal Mode As Integer) As String
            ' Mode 1 encodes before doubling quotes; other modes only double them, so It's becomes
            ' It''s.
            If Mode = 1 Then Text = HttpUtility.HtmlEncode(Text)
            Return Text.Replace("'", "''")
        End Function

        ' A one-way SHA-256 hash of the text, as hexadecimal.
        Public Shared Function Encrypt(ByVal Text As String) As String
            Using Hash As SHA256 = SHA256.Create()
                ' Dropping BitConverter's dashes leaves 64 uppercase hex characters; with no salt,
                ' equal texts give equal hashes.
                Return BitConverter.ToString(Hash.ComputeHash(Encoding.UTF8.GetBytes(Text))).Replace("-", "")
            End Using
        End Function
    End Class

End Namespace
