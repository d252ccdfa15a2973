Imports System.Security.Claims
Imports System.Web
Imports Telerik.Web.UI
Imports System.DirectoryServices
Imports System.Data.OleDb

Public Class upgrades_auth_ad
    Inherits System.Web.UI.Page

    Protected WithEvents litHead As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents RadCodeBlock1 As Global.Telerik.Web.UI.RadCodeBlock
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents RadScriptManager1 As Global.Telerik.Web.UI.RadScriptManager
    Protected WithEvents RadAjaxManager1 As Global.Telerik.Web.UI.RadAjaxManager
    Protected WithEvents DialogTitleLabel As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Logo As Global.System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents UserID As Global.Telerik.Web.UI.RadSearchBox
    Protected WithEvents ShowDomains As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents UserID2 As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents HideDomains As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Password As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents LogonButton As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents StatusLabel As Global.System.Web.UI.WebControls.Label
    Protected WithEvents LogonButton2 As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not Page.IsPostBack Then

            ' The timeout is in minutes, so 1440 keeps the session alive for 24 hours.
            Session.Timeout = 1440
            litHead.Text = System.Environment.NewLine + Passwordstate.Common.ReturnCSSStyling()

            ShowDomains.Visible = True
            HideDomains.Visible = False
            QueryADDomains()

            UserID.Focus()
        End If

    End Sub

    Sub QueryADDomains()

        Dim DTADDomains As New DataTable

        DTADDomains = QueryAllADDomains()

        If DTADDomains.Rows.Count = 0 Then
        Else
            For Each dr As DataRow In DTADDomains.Rows()

                ' Text carries a trailing backslash so it can be joined to the typed name. The
                ' value is the bare NetBIOS name.
                Dim item = New SearchContextItem(dr("ADDomainNetBIOS").ToString() + "\", dr("ADDomainNetBIOS").ToString())
                UserID.SearchContext.Items.Add(item)

            Next
        End If

        DTADDomains.Dispose()

        ' The local item is always added last, even when no domains exist. Its value is empty.
        Dim LocalItem = New SearchContextItem("Local Login Account\", "")
        UserID.SearchContext.Items.Add(LocalItem)

    End Sub

    Public Shared Function QueryAllADDomains() As DataTable

        Dim SQL As String = ""

        Dim args As New DataSourceSelectArguments(Nothing)
        Dim ThisData As DataView = Nothing

        Dim dsADDomains As SqlDataSource = New SqlDataSource()
        dsADDomains.ConnectionString = System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString

        SQL = "SELECT  * "
        SQL += "FROM (SELECT ADDomainNetBIOS, DefaultDomain, "
        ' ROW_NUMBER keeps one row per NetBIOS name, and the outer sort lists the default domain
        ' first.
        SQL += "ROW_NUMBER() OVER (PARTITION BY ADDomainNetBIOS ORDER BY ADDomainNetBIOS DESC) AS RowNumber "
        SQL += "FROM   [ADDomains] ) AS a "
        SQL += "WHERE a.RowNumber = 1 "
        SQL += "ORDER BY a.DefaultDomain DESC, a.ADDomainNetBIOS"

        dsADDomains.SelectCommand = SQL

        ThisData = dsADDomains.Select(args)

        ' Need to remove duplicate ADDomains from what is returned to the browser
        Dim NoDupes As New DataTable

        ' Only the name column goes back to the caller. DefaultDomain is used for ordering only.
        NoDupes.Columns.Add("ADDomainNetBIOS")

        For Each m As DataRowView In ThisData
            NoDupes.Rows.Add(m("ADDomainNetBIOS"))
        Next

        ThisData.Dispose()
        dsADDomains.Dispose()

        Return NoDupes

    End Function

    Protected Sub LogonButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LogonButton.Click

        ' Pressing Enter key in the Textbox - we need to tell Passwordstate to press the LogonButton2 button
        Dim script As String = "clickLogonButton2();"
        ' RegisterStartupScript registers a script only once per request for the same type and
        ' key.
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "CloseWindow", script.ToString(), True)

    End Sub

    Protected Sub LogonButton2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LogonButton2.Click

        Dim LoginName As String = ""
        Dim IsLocal As Boolean = False

        ' Each item's text ends in a backslash, so this gives context plus name. For example,
        ' "Local Login Account\" + "Admin" becomes "local login account\admin", and the Replace
        ' below leaves "admin".
        LoginName = LCase(UserID.SearchContext.SelectedItem.Text + UserID.Text)

        If LoginName.Contains("local login account") Then
            IsLocal = True
            LoginName = LoginName.Replace("local login account\", "")
        End If

        If Not IsLocal Then
            AuthenticateAD()
        Else
            ' An empty password returns without any status message.
            If Not Password.Text = "" Then
                If AuthenticateUser(LoginName, Password.Text) Then
                    ' Local sign-ins store the bare lower-cased name, while directory sign-ins
                    ' store "domain\name".
                    Session("UserID") = LoginName
                    ' Passing True ends the response here, so nothing after the redirect runs.
                    HttpContext.Current.Response.Redirect("/upgrades/step2.aspx", True)
                Else
                    Session("Authenticated") = ""
                    StatusLabel.Text = "Status: Incorrect UserName or Password"
                    StatusLabel.ForeColor = Drawing.Color.Red
                End If
            End If
        End If

    End Sub

    Sub AuthenticateAD()

        ' Generally speaking, if a domain is registered in the Passwordstate website (ie. under System (main icon), Administration, ADDomains), then in most cases, we can
        ' authenticate just fine if you do not specify a domain name - this query doesn't always work in every domain because their might be a trust setup, so in those cases, our 'alternative' logon page allows you to specify a domain of which you want to authenticate against.
        Dim LDAPAuthPath As String = ""
        Dim AuthType As AuthenticationTypes = AuthenticationTypes.Secure   ' Secure, or Encryption (ie. use LDAPS)
        Dim HostName As String = ""
        Dim ErrorMessage As String = ""
        Dim BindPath As String = ""
        Dim Query As String = ""
        Dim AllowLogin As Boolean = False

        Dim domain As String = ""
        Dim username As String = ""
        Dim LoginName As String = ""

        LoginName = LCase(UserID.SearchContext.SelectedItem.Text + UserID.Text)

        ' Strip out domain\username 
        Dim LoginParts As String()
        LoginParts = LoginName.Split("\")
        username = LoginParts(1)
        domain = LoginParts(0)

        Query = ""

        Using connection As OleDbConnection = New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            connection.Open()

            ' Test we can access the AD Domain - this query tests directly against the NETBIOS domain name entered into the Passworstate screen
            ' OLE DB parameters are positional, so the "?" placeholders bind in the order they are
            ' added and the parameter name is ignored.
            Query = "SELECT * FROM [ADDomains] WHERE (ADDomainNetBIOS = ?) ORDER BY DefaultDomain ASC"

            Dim command As OleDbCommand = New OleDbCommand(Query, connection)
            command.Parameters.AddWithValue("@ADDomainNetBIOS", domain)
            Dim reader As OleDbDataReader = command.ExecuteReader()
            If reader.HasRows Then
                ' Rows come back sorted by DefaultDomain ascending and each row overwrites the last,
                ' so with several matches the row with the highest DefaultDomain wins.
                Do While reader.Read()
                    LDAPAuthPath = reader("ADDomainLDAP")
                    HostName = reader("FQDN")

                    ' We might be using LDAPS, but we can increase the authentication type to Encryption for added security if we want, as the port connection will changes from 389 to 636 once this happens
                    If CInt(Session("BuildNo")) > 8242 Then
                        If reader("LDAP").ToString() = "False" Then
                            AuthType = AuthenticationTypes.Encryption
                            HostName = HostName + ":636"
                        End If
                    End If
                Loop
            End If
            reader.Dispose()
            command.Dispose()

        End Using

        ' I store the LDAP path in the database so people do not need to know this information when configuring this page
        BindPath = "LDAP://" & HostName

        ' An empty path means no domain row matched. The bind itself uses the FQDN in
        ' BindPath, not this path.
        If Not LDAPAuthPath = "" Then

            ' Code in this region I largely obtained from: http://support.microsoft.com/kb/315092
            ' What is different with the code below is that we are not not logging into a specific domain, we are trying to log in using the credentials
            ' supplied by the user directly against a particular AD Domain (this AD can be in any Trusted domain as) under the Passwordstate page

            Dim entry As New DirectoryEntry(BindPath, LoginName, Password.Text, AuthType)

            Try

                ' An empty password would bind with the server's own credentials, so it is refused
                ' as a failed bind.
                If Password.Text = "" Then Throw New UnauthorizedAccessException()

                ' Bind to the native AdsObject to force authentication.
                Dim Obj As Object = entry.NativeObject

                ' Reaching this point means the bind succeeded. A failed bind throws, and the
                ' Catch below turns it into a login failure.
                Dim Search As New DirectorySearcher(entry)

                ' The name is escaped so that characters such as "*" or "(" match literally
                ' instead of changing the filter.
                Search.Filter = "(SAMAccountName=" + EscapeLdapFilterValue(username) + ")"
                Search.PropertiesToLoad.Add("cn")

                Dim SearchResults As SearchResult = Search.FindOne()
                Search.Dispose()

                ' A successful bind with no matching SAMAccountName is still refused.
                If SearchResults Is Nothing Then
                    AllowLogin = False
                Else
                    AllowLogin = True
                End If

            Catch ex As System.Exception
                Session("Authenticated") = ""
                Session("HomePage_Records") = Nothing
                AllowLogin = False
                ErrorMessage = "Login failed - please check user name or password"
            End Try
            entry.Dispose()

            If AllowLogin Then
                HttpContext.Current.Session("UserID") = LoginName
                HttpContext.Current.Response.Redirect("/upgrades/step2.aspx", True)
            Else
                Session("Authenticated") = ""
                Session("HomePage_Records") = Nothing
                StatusLabel.ForeColor = Drawing.Color.Red
                ' The message is HTML-encoded before it goes into the label.
                StatusLabel.Text = HttpUtility.HtmlEncode(ErrorMessage)
            End If

        Else
            Session("Authenticated") = ""
            Session("HomePage_Records") = Nothing
            AllowLogin = False
            ErrorMessage = "Login failed - error querying Active Directory"

            StatusLabel.ForeColor = Drawing.Color.Red
            StatusLabel.Text = HttpUtility.HtmlEncode(ErrorMessage)
        End If

    End Sub

    ''' <summary>
    ''' Backslash is replaced first, so backslashes added by the later escapes are not escaped
    ''' again. For example, "a*b" becomes "a\2ab". Nothing returns "".
    ''' </summary>
    Private Shared Function EscapeLdapFilterValue(ByVal Value As String) As String
        If Value Is Nothing Then Return ""
        Return Value.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ControlChars.NullChar, "\00")
    End Function

    Public Shared Function AuthenticateUser(ByVal UserName As String, ByVal Password As String) As Boolean

        Dim Query As String = ""
        Dim AllowLogin As Boolean = False

        Query = ""

        Try

            Using connection As OleDbConnection = New OleDbConnection("Provider=SQLNCLI11;" & System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                connection.Open()

                ' Has user been deleted?
                Query = "SELECT * FROM [UserAccounts] WHERE (UserID = ?)"

                Dim command As OleDbCommand = New OleDbCommand(Query, connection)
                command.Parameters.AddWithValue("@UserID", UserName)
                Dim reader As OleDbDataReader = command.ExecuteReader()

                If reader.HasRows Then
                    While reader.Read()

                        ' Any row whose decrypted stored password equals the entered one allows the
                        ' login.
                        If Password = Passwordstate.Password.ExtractPasswordValue("UserAccounts", "UserID", UserName, "Password", Passwordstate.Crypto.AES_Decrypt(Passwordstate.Common.CheckNullByte(reader("Password")))) Then
                            AllowLogin = True
                        End If

                    End While
                End If

                reader.Dispose()
                command.Dispose()

            End Using

        Catch ex As System.Exception

            ' Errors are kept in session and logged rather than rethrown, so the caller only sees
            ' False.
            System.Web.HttpContext.Current.Session("ErrorCode") = ex.Message.ToString()
            System.Web.HttpContext.Current.Session("stacktrace") = ex.StackTrace.ToString()

            Passwordstate.Common.AddDebugInfoData("General Error", "Error Code = " + ex.Message.ToString() + ", StackTrace = " + ex.StackTrace.ToString(), "Error")

        Finally

            ' Assigning in Finally means a failed query or decryption returns False.
            AuthenticateUser = AllowLogin

        End Try

    End Function

End Class
