' Stand-in for the Telerik.Web.UI controls that the sign-in page uses (no registry serves them):
' only the members the page calls. The namespace is the project's root namespace.
Public Class RadScriptManager
    Inherits ScriptManager
End Class

Public Class RadAjaxManager
    Inherits Control
End Class

Public Class RadCodeBlock
    Inherits Control
End Class

Public Class SearchContextItem
    Public Property Text As String
    Public Property Value As String

    Public Sub New(ByVal Text As String, ByVal Value As String)
        Me.Text = Text
        Me.Value = Value
    End Sub
End Class

Public Class SearchContext
    Public ReadOnly Property Items As New List(Of SearchContextItem)
    Public SelectedIndex As Integer

    Public ReadOnly Property SelectedItem As SearchContextItem
        Get
            Return Items(SelectedIndex)
        End Get
    End Property
End Class

' A text box with a list of search contexts in front of it. The items live in view state; a
' postback brings the text and the index of the chosen item.
Public Class RadSearchBox
    Inherits Control
    Implements IPostBackDataHandler

    Public ReadOnly Property SearchContext As New SearchContext
    Public Property Text As String = ""

    Protected Overrides Function SaveViewState() As Object
        Return SearchContext.Items.SelectMany(Function(i) {i.Text, i.Value}).ToArray()
    End Function

    Protected Overrides Sub LoadViewState(ByVal State As Object)
        Dim Values As String() = State
        For i = 0 To Values.Length - 1 Step 2
            SearchContext.Items.Add(New SearchContextItem(Values(i), Values(i + 1)))
        Next
    End Sub

    Public Function LoadPostData(ByVal Key As String, ByVal Posted As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
        Text = Posted(Key)
        SearchContext.SelectedIndex = Val(Posted(Key & "$ctx"))
        Return False
    End Function

    Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
    End Sub

    Protected Overrides Sub Render(ByVal Writer As HtmlTextWriter)
        Writer.Write("<select name=""{0}$ctx"">", UniqueID)
        For i = 0 To SearchContext.Items.Count - 1
            Writer.Write("<option value=""{0}""{1}>{2}</option>", i, If(i = SearchContext.SelectedIndex, " selected", ""), HttpUtility.HtmlEncode(SearchContext.Items(i).Text))
        Next
        Writer.Write("</select><input type=""text"" id=""{0}"" name=""{1}"" value=""{2}"" />", ClientID, UniqueID, HttpUtility.HtmlAttributeEncode(Text))
    End Sub

End Class
