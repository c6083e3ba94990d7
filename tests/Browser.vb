''' <summary>
''' Uses the site that start.sh serves as a browser does: GET, postback of the form as rendered
''' (hidden and text inputs, chosen options) with some fields changed, and the LoadAjax page method.
''' </summary>
Public Class Browser
    Public Shared ReadOnly Root As String = "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("PORT"), "8080")
    Private ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer})
    Public Html As String
    Public Url As Uri

    Public Sub New(Optional ByVal signIn As Boolean = True)
        If signIn Then
            Open("/stubs/Login.aspx")
            PostBack("btnSignIn", ("txtUserCode", "U1"), ("txtHoCode", "H1"))
        End If
    End Sub

    Public Sub Open(ByVal path As String)
        Show(client.GetAsync(Root & path).Result)
    End Sub

    ''' <summary>target is the control's id, with "|" and the event argument where it takes one;
    ''' fields are named by their element id, or its end in a grid row (txtAccount_0).</summary>
    Public Sub PostBack(ByVal target As String, ParamArray fields() As (Id As String, Value As String))
        Dim form As New Dictionary(Of String, String), names As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input\s[^>]*>|<select\s[\s\S]*?</select>")
            Dim name As String = Attr(m.Value, "name"), type As String = Attr(m.Value, "type")
            If name Is Nothing OrElse type = "button" OrElse type = "submit" Then Continue For
            names(If(Attr(m.Value, "id"), name)) = name
            If m.Value.StartsWith("<select") Then
                form(name) = Regex.Match(m.Value, "<option selected=""selected"" value=""([^""]*)""").Groups(1).Value
            Else
                form(name) = If(Attr(m.Value, "value"), "")
            End If
        Next
        Dim parts() As String = target.Split("|"c)
        form("__EVENTTARGET") = parts(0)
        form("__EVENTARGUMENT") = If(parts.Length > 1, parts(1), "")
        For Each f In fields
            form(names.First(Function(n) n.Key = f.Id OrElse n.Key.EndsWith("_" & f.Id)).Value) = f.Value
        Next
        Show(client.PostAsync(Url, New FormUrlEncodedContent(form)).Result)
    End Sub

    Private Sub Show(ByVal response As HttpResponseMessage)
        Url = response.RequestMessage.RequestUri
        Html = response.Content.ReadAsStringAsync().Result
    End Sub

    Private Shared Function Attr(ByVal tag As String, ByVal name As String) As String
        Dim m As Match = Regex.Match(tag, "^<\w+\s(?:[^>]*\s)?" & name & "=""([^""]*)""")
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

    ''' <summary>The value of the input with this id, or this end of it.</summary>
    Public Function Value(ByVal id As String) As String
        Return Attr(Regex.Match(Html, "<input [^>]*id=""(\w+_)?" & id & """[^>]*>").Value, "value")
    End Function

    ''' <summary>The sub codes of the grid's lines, in order.</summary>
    Public Function Lines() As String
        Return String.Join(",", Regex.Matches(Html, "hdnDepCode_\d+"" type=""hidden"" value=""(\w+)""").Select(Function(m) m.Groups(1).Value))
    End Function

    Public Function LoadAjax(ByVal paramData As String) As String
        Dim body As New StringContent("{""paramData"":" & paramData & "}", Text.Encoding.UTF8, "application/json")
        Dim json As String = client.PostAsync(Root & "/FA_OPMarking.aspx/LoadAjax", body).Result.Content.ReadAsStringAsync().Result
        Return Text.Json.JsonDocument.Parse(json).RootElement.GetProperty("d").GetString()
    End Function
End Class
