' Stand-in for Active Directory behind System.DirectoryServices (Mono does not bind): each directory
' is the lines of stubs/directory.txt that begin with its FQDN, "FQDN DOMAIN\name password".
Namespace System.DirectoryServices

    Public Enum AuthenticationTypes
        Secure = 1
        Encryption = 2
    End Enum

    Public Class DirectoryEntry
        Inherits System.ComponentModel.Component
        Private ReadOnly Host, UserName, Password As String

        Public Sub New(ByVal Path As String, ByVal UserName As String, ByVal Password As String, ByVal AuthenticationType As AuthenticationTypes)
            Host = Path.Replace("LDAP://", "")
            Me.UserName = UserName
            Me.Password = Password
        End Sub

        Friend Function Accounts() As IEnumerable(Of String())
            Return File.ReadAllLines(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../stubs/directory.txt")).Select(Function(l) l.Split(" "c)).Where(Function(a) a(0).Equals(Host, StringComparison.OrdinalIgnoreCase))
        End Function

        ' The bind: a wrong name or password throws, as a directory refuses it. An empty password
        ' binds with the server's own credentials, as ADSI does, and succeeds.
        Public ReadOnly Property NativeObject As Object
            Get
                If Password <> "" AndAlso Not Accounts().Any(Function(a) a(1).Equals(UserName, StringComparison.OrdinalIgnoreCase) AndAlso a(2) = Password) Then
                    Throw New UnauthorizedAccessException("Logon failure: unknown user name or bad password.")
                End If
                Return Me
            End Get
        End Property
    End Class

    Public Class DirectorySearcher
        Inherits System.ComponentModel.Component
        Private ReadOnly Entry As DirectoryEntry
        Public Property Filter As String
        Public ReadOnly Property PropertiesToLoad As New List(Of String)

        Public Sub New(ByVal Entry As DirectoryEntry)
            Me.Entry = Entry
        End Sub

        ' Takes "(sAMAccountName=value)", with "(", ")" and "*" in the value only as \XX escapes.
        Public Function FindOne() As SearchResult
            Dim Match = Regex.Match(Filter, "^\(sAMAccountName=([^()*]*)\)$", RegexOptions.IgnoreCase)
            If Not Match.Success Then Throw New ArgumentException("The search filter is invalid.")
            Dim Name = Regex.Replace(Match.Groups(1).Value, "\\([0-9a-fA-F]{2})", Function(m) ChrW(Convert.ToInt32(m.Groups(1).Value, 16)))
            Return If(Entry.Accounts().Any(Function(a) a(1).Substring(a(1).IndexOf("\"c) + 1).Equals(Name, StringComparison.OrdinalIgnoreCase)), New SearchResult, Nothing)
        End Function
    End Class

    Public Class SearchResult
    End Class

End Namespace
