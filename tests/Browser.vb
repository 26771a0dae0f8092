<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Drives the site that scripts/start.sh started, as a browser does: it keeps the session cookie,
' posts a page's form back with the page's own fields, and posts JSON to its page methods.
Public Class Browser
    Public Const PatientPage As String = "/verbalorder.aspx?Pt_No=P0001&IpNo=IP0001&AdmitDate=01/12/2026&DoCode=D001"
    ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()}) With {.BaseAddress = New Uri("http://127.0.0.1:8080/")}
    Public Html, Url As String

    Public Shared Function SignedIn(user As String, password As String) As Browser
        Dim browser As New Browser
        browser.Open(PatientPage)
        browser.PostBack("txtUserName", user, "txtPassword", password, "btnLogin", "Sign in")
        Return browser
    End Function

    Public Function Open(address As String) As String
        Return Read(client.GetAsync(address).Result)
    End Function

    ' Pairs of name and value overlay the page's fields; Nothing as the value leaves that field out.
    Public Function PostBack(ParamArray fields() As String) As String
        Dim form As New Dictionary(Of String, String)
        For Each input As Match In Regex.Matches(Html, "<input [^>]*>")
            Dim type = Attribute(input.Value, "type")
            If type = "hidden" OrElse type = "text" Then form(Attribute(input.Value, "name")) = Attribute(input.Value, "value")
            If type = "checkbox" AndAlso input.Value.Contains("checked") Then form(Attribute(input.Value, "name")) = "on"
        Next
        For Each area As Match In Regex.Matches(Html, "<textarea name=""([^""]+)""[^>]*>([^<]*)</textarea>")
            form(area.Groups(1).Value) = WebUtility.HtmlDecode(area.Groups(2).Value)
        Next
        For i = 0 To fields.Length - 1 Step 2
            form.Remove(fields(i))
            If fields(i + 1) IsNot Nothing Then form(fields(i)) = fields(i + 1)
        Next
        Return Read(client.PostAsync(Url, New FormUrlEncodedContent(form)).Result)
    End Function

    Public Function PageMethod(name As String, json As String) As String
        Dim response = client.PostAsync("verbalorder.aspx/" & name, New StringContent(json, Encoding.UTF8, "application/json")).Result
        Return JsonDocument.Parse(response.Content.ReadAsStringAsync().Result).RootElement.GetProperty("d").GetString()
    End Function

    ' The page's view of an order of the seed admission IP0001, as its View link asks for it.
    Public Function ViewOrder(number As String) As String
        Return PageMethod("LoadVerbalOrder", "{""paramData"":{""IPNO"":""IP0001"",""ptno"":""P0001"",""Docode"":""D001"",""VONkey"":""" & number & """}}")
    End Function

    Public Function Field(name As String) As String
        Return Attribute(Regex.Match(Html, "<input name=""" & Regex.Escape(name) & """[^>]*>").Value, "value")
    End Function

    ' Whether the list of orders shows an order with these instructions.
    Public Function Listed(instructions As String) As Boolean
        Return Regex.IsMatch(Html, "_LblInstructions_\d+"">" & Regex.Escape(instructions) & "</span>")
    End Function

    ' The postback target of the edit control in the list row that shows the text, "" where the row has none.
    Public Function EditTarget(text As String) As String
        Dim row = Regex.Matches(Html, "<tr>.*?</tr>", RegexOptions.Singleline).First(Function(r) r.Value.Contains(text)).Value
        Return Regex.Match(row, "__doPostBack\(&#39;([^&]+imgEdit)&#39;").Groups(1).Value
    End Function

    Function Read(response As HttpResponseMessage) As String
        Url = response.RequestMessage.RequestUri.PathAndQuery
        Html = response.Content.ReadAsStringAsync().Result
        Return Html
    End Function

    Shared Function Attribute(tag As String, name As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(tag, " " & name & "=""([^""]*)""").Groups(1).Value)
    End Function
End Class
