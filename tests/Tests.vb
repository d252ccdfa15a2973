' Runs the jobs of the sign-in page through the started site: Tests.exe http://host:port/ad.aspx
Module Tests

    ''' <summary>
    ''' Set once from the first argument, and every request made by Send goes to this address.
    ''' </summary>
    Dim Url As String
    ''' <summary>
    ''' These counts decide the exit code: 0 only when Failed stays 0.
    ''' </summary>
    Dim Passed, Failed As Integer

    Sub Main(ByVal Args As String())
        Url = Args(0)

        Dim Page = Send(Nothing)
        ' Collects the text of each option of the context list in page order, so the next check
        ' tests both membership and order.
        Dim Contexts = Regex.Matches(Page, "<option value=""\d+""[^>]*>([^<]*)</option>").Cast(Of Match)().Select(Function(m) m.Groups(1).Value)
        Check("each domain once, the default first, the local account last", String.Join("|", Contexts) = "CORP\|BRANCH\|LEGACY\|Local Login Account\")
        Check("the head is styled and the user box has the focus", Page.Contains("<style") AndAlso Page.Contains("WebForm_AutoFocus('UserID')"))

        ' Posting LogonButton as the event target stands for pressing Enter, and the page is
        ' expected to answer with script rather than a sign-in.
        Dim Enter = Send(Page, "__EVENTTARGET=LogonButton")
        Check("Enter answers with clickLogonButton2()", Regex.IsMatch(Enter, "CDATA\[\s*clickLogonButton2\(\);"))
        Check("clickLogonButton2 posts LogonButton2", Enter.Contains("function clickLogonButton2() { __doPostBack('LogonButton2', ''); }"))

        Dim Log = "src/App_Data/debug.log"
        ' Records the log size before the undecryptable-value case, so that growth afterwards
        ' shows a new entry was written. A missing file counts as 0.
        Dim Logged = If(File.Exists(Log), New FileInfo(Log).Length, 0)
        Check("a local account signs in", SignIn("Local Login Account\", "admin", "Admin#2026") = "/upgrades/step2.aspx")
        Check("a wrong local password is refused in red", SignIn("Local Login Account\", "admin", "admin#2026").Contains("color:Red;"">Status: Incorrect UserName or Password<"))
        Check("a stored value that does not decrypt is refused and logged", SignIn("Local Login Account\", "broken", "x").Contains("Status: Incorrect UserName or Password") AndAlso New FileInfo(Log).Length > Logged)

        Check("a directory account signs in", SignIn("CORP\", "jdoe", "Welcome#1") = "/upgrades/step2.aspx")
        Check("a wrong directory password is refused", SignIn("CORP\", "jdoe", "Welcome#2").Contains("Login failed - please check user name or password"))
        ' The directory stub binds an empty password and succeeds, so this refusal has to come
        ' from the page itself.
        Check("an empty directory password is refused", SignIn("CORP\", "jdoe", "").Contains("Login failed - please check user name or password"))
        ' The parentheses must reach the directory search as \XX escapes for the stub's filter to
        ' accept the name and find the account.
        Check("a name with a filter character signs in", SignIn("CORP\", "j(smith)", "Welcome#2") = "/upgrades/step2.aspx")
        Check("a domain with no LDAP path is refused", SignIn("LEGACY\", "jdoe", "Welcome#1").Contains("Login failed - error querying Active Directory"))

        Console.WriteLine("{0} passed, {1} failed", Passed, Failed)
        Environment.Exit(If(Failed = 0, 0, 1))
    End Sub

    Sub Check(ByVal Name As String, ByVal Ok As Boolean)
        Console.WriteLine(If(Ok, "pass: ", "FAIL: ") & Name)
        If Ok Then Passed += 1 Else Failed += 1
    End Sub

    ' Posts LogonButton2 from a new page with the chosen context; gives the redirect's path or the page.
    Function SignIn(ByVal Context As String, ByVal Name As String, ByVal Password As String) As String
        Dim Page = Send(Nothing)
        ' Takes the option whose text is exactly the context; if none matches, Index is empty.
        Dim Index = Regex.Match(Page, "<option value=""(\d+)""[^>]*>" & Regex.Escape(Context) & "<").Groups(1).Value
        ' UserID$ctx is the name under which the search box renders its context list.
        Return Send(Page, "__EVENTTARGET=LogonButton2&UserID$ctx=" & Index & "&UserID=" & Uri.EscapeDataString(Name) & "&Password=" & Uri.EscapeDataString(Password))
    End Function

    ' GETs the page, or posts the fields with every hidden field of the given page.
    Function Send(ByVal Page As String, Optional ByVal Fields As String = "") As String
        Dim Request = CType(WebRequest.Create(Url), HttpWebRequest)
        ' Keeps a 302 as the response itself, so Send can return the redirect target instead of
        ' following it.
        Request.AllowAutoRedirect = False
        Request.UserAgent = "Mozilla/5.0 Chrome/120" ' a browser, so that the page renders its scripts
        If Page IsNot Nothing Then
            ' Copies hidden fields such as view state from the previous page, skipping any field
            ' already given, such as __EVENTTARGET. The search box's context items are restored
            ' from that view state.
            For Each Hidden As Match In Regex.Matches(Page, "<input type=""hidden"" name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
                If Not Fields.Contains(Hidden.Groups(1).Value & "=") Then Fields &= "&" & Hidden.Groups(1).Value & "=" & Uri.EscapeDataString(WebUtility.HtmlDecode(Hidden.Groups(2).Value))
            Next
            Request.Method = "POST"
            Request.ContentType = "application/x-www-form-urlencoded"
            Using Body As New StreamWriter(Request.GetRequestStream())
                Body.Write(Fields)
            End Using
        End If
        Using Response = CType(Request.GetResponse(), HttpWebResponse)
            ' The Location header is resolved against the request address, and only its path is
            ' kept, e.g. "/upgrades/step2.aspx".
            If Response.StatusCode = HttpStatusCode.Found Then Return New Uri(Request.RequestUri, Response.Headers("Location")).AbsolutePath
            ' An error status never gets here, because GetResponse throws a WebException for it,
            ' which ends the run.
            Return New StreamReader(Response.GetResponseStream()).ReadToEnd()
        End Using
    End Function

End Module
