Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

' Drives DepartmentIssue.aspx over HTTP as a browser without script does: it keeps the session
' cookie, reads the form's fields from each answer and posts them back with the control pressed.
Public Class PageClient
    Public Shared ReadOnly SiteUrl As String = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8080")
    Private ReadOnly _http As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()})
    Public Property Html As String
    Public Property Form As New Dictionary(Of String, String)

    Public Shared Function Open() As PageClient
        Dim client As New PageClient
        client.Load(client._http.GetStringAsync(SiteUrl & "/DepartmentIssue.aspx").Result)
        Return client
    End Function

    Private Sub Load(sHtml As String)
        Html = sHtml
        Form.Clear()
        For Each m As Match In Regex.Matches(sHtml, "<input\b[^>]*>")
            Dim sType As String = Attr(m.Value, "type").ToLowerInvariant()
            Dim sName As String = Attr(m.Value, "name")
            If sName = "" OrElse sType = "submit" OrElse sType = "image" OrElse sType = "button" Then Continue For
            If sType = "checkbox" AndAlso Not m.Value.Contains("checked=") Then Continue For
            Form(sName) = If(sType = "checkbox", "on", Attr(m.Value, "value"))
        Next
        For Each m As Match In Regex.Matches(sHtml, "<select name=""([^""]+)""[\s\S]*?<option selected=""selected"" value=""([^""]*)""")
            Form(m.Groups(1).Value) = m.Groups(2).Value
        Next
    End Sub

    Private Shared Function Attr(sTag As String, sName As String) As String
        Dim m As Match = Regex.Match(sTag, "\s" & sName & "=""([^""]*)""")
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), "")
    End Function

    ' Presses a submit button (by name) or, with bImage, an image button, and loads the answer
    Public Sub Press(sName As String, Optional bImage As Boolean = False)
        Dim fields As New List(Of KeyValuePair(Of String, String))(Form)
        If bImage Then
            fields.Add(New KeyValuePair(Of String, String)(sName & ".x", "5"))
            fields.Add(New KeyValuePair(Of String, String)(sName & ".y", "5"))
        Else
            fields.Add(New KeyValuePair(Of String, String)(sName, "x"))
        End If
        Dim answer As HttpResponseMessage = _http.PostAsync(SiteUrl & "/DepartmentIssue.aspx", New FormUrlEncodedContent(fields)).Result
        Load(answer.Content.ReadAsStringAsync().Result)
        If Not answer.IsSuccessStatusCode Then Throw New Exception("The page answered " & answer.StatusCode.ToString() & ": " & Html)
    End Sub

    ' The control name that ends in "$sId" in the repeater row whose field sKeyId holds sKeyValue
    Public Function RowName(sId As String, sKeyId As String, sKeyValue As String) As String
        For Each pair In Form
            If pair.Key.EndsWith("$" & sKeyId, StringComparison.Ordinal) AndAlso pair.Value = sKeyValue Then
                Return pair.Key.Substring(0, pair.Key.Length - sKeyId.Length) & sId
            End If
        Next
        Throw New Exception("No row with " & sKeyId & " = " & sKeyValue)
    End Function

    ' The name of the entry (footer) row's control sId
    Public Function Footer(sId As String) As String
        Return Form.Keys.Single(Function(k) k.StartsWith("RptAddItems$") AndAlso k.EndsWith("$txtMedName")).Replace("txtMedName", sId)
    End Function

    ' The name of control sId in the row of the issue list (RptDepIssueDetails) that shows sIssueNo
    Public Function IssueRow(sIssueNo As String, sId As String) As String
        Dim m As Match = Regex.Match(Html, "id=""(RptDepIssueDetails_ctl\d+)_lblIssueNo(?:_\d+)?""[^>]*>" & sIssueNo & "<")
        If Not m.Success Then Throw New Exception("The issue list does not show " & sIssueNo)
        Return m.Groups(1).Value.Replace("_", "$") & "$" & sId
    End Function

    ' Texts of the elements whose id ends in "_sId" (labels of repeater rows), in order
    Public Function Texts(sId As String) As List(Of String)
        Return Regex.Matches(Html, "id=""[^""]*_" & sId & "(?:_\d+)?""[^>]*>([^<]*)<").Select(Function(m) m.Groups(1).Value.Trim()).ToList()
    End Function

    ' The messages that the answer's scripts show
    Public Function Messages() As List(Of String)
        Return Regex.Matches(Html, "#divMessage'\)\.html\('([^']*)'\)|ShowError\('[^']*','([^']*)'\)").
            Select(Function(m) m.Groups(1).Value & m.Groups(2).Value).ToList()
    End Function
End Class
