Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Npgsql

' Drives the running site (./run.sh start) as a browser does: one cookie jar, full postbacks of the named inputs.
Public Class FormSession
    Public Const SiteUrl As String = "http://127.0.0.1:8080/"
    Private ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer})
    Private url As String
    Public Property Html As String

    Public Sub Open(query As String)
        url = SiteUrl & "EnterWholeBloodBagSeperation.aspx?" & query
        Html = client.GetStringAsync(url).Result
    End Sub

    ' Opens the form for a new whole-blood bag, bleeded daysAgo days ago; gives its number (stock id "S" & number).
    Public Function OpenNewBag(Optional daysAgo As Integer = 2) As String
        Dim id = Guid.NewGuid().ToString("N").Substring(0, 12)
        Db.Execute("INSERT INTO blood_stock VALUES (@Id, 'HO1', @Bag, @Bag, 'OP', CURRENT_DATE - @Days, '101', 450.4, FALSE)",
                   "Id", "S" & id, "Bag", "WB" & id, "Days", daysAgo)
        Open("processcode=S" & id & "&bagno=WB" & id & "&LoadingForEditing=no&EditVal=")
        Return id
    End Function

    ' Posts the form back as the browser would: enabled named inputs, checked boxes, then the given fields (by name or its
    ' last part; a disabled box named here is posted, as the page's scripts enable it), with target as the event's source.
    Public Sub Post(target As String, Optional fields As IDictionary(Of String, String) = Nothing)
        Dim form As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input\b[^>]*>")
            Dim name = Attr(m.Value, "name"), type = Attr(m.Value, "type")
            If name Is Nothing OrElse m.Value.Contains("disabled=") OrElse {"image", "button", "submit"}.Contains(type) Then Continue For
            If type = "checkbox" AndAlso Not m.Value.Contains("checked=") Then Continue For
            form(name) = If(Attr(m.Value, "value"), If(type = "checkbox", "on", ""))
        Next
        For Each m As Match In Regex.Matches(Html, "<textarea\b[^>]*name=""([^""]*)""[^>]*>([^<]*)</textarea>")
            form(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value).TrimStart(ChrW(10), ChrW(13))
        Next
        If fields IsNot Nothing Then
            For Each f In fields
                form(FullName(f.Key)) = f.Value
            Next
        End If
        If target.Contains("img") Then
            form(FullName(target) & ".x") = "5"
            form(FullName(target) & ".y") = "5"
        Else
            form("__EVENTTARGET") = target
        End If
        Dim response = client.PostAsync(url, New FormUrlEncodedContent(form)).Result
        Html = response.Content.ReadAsStringAsync().Result
        Assert.True(response.IsSuccessStatusCode, Html)
    End Sub

    ' The name of the input whose name is nameOrEnd or ends in "$" & nameOrEnd.
    Public Function FullName(nameOrEnd As String) As String
        Dim m = Regex.Match(Html, "name=""((?:[^""]*\$)?" & Regex.Escape(nameOrEnd) & ")""")
        Assert.True(m.Success, "no input " & nameOrEnd)
        Return m.Groups(1).Value
    End Function

    ' The values of the inputs named nameEnd or whose name ends in "$" & nameEnd (one per grid row for a row's field).
    Public Function Values(nameEnd As String) As List(Of String)
        Return (From m As Match In Regex.Matches(Html, "<input\b[^>]*\bname=""(?:[^""]*\$)?" & nameEnd & """[^>]*>")
                Select If(Attr(m.Value, "value"), "")).ToList()
    End Function

    Public Function Value(nameEnd As String) As String
        Return Values(nameEnd).Single()
    End Function

    ' The messages of the ShowError calls that the page registered.
    Public Function Errors() As List(Of String)
        Return (From m As Match In Regex.Matches(Html, "ShowError\('\w+','((?:[^'\\]|\\.)*)'\)") Select m.Groups(1).Value).ToList()
    End Function

    Private Shared Function Attr(tag As String, name As String) As String
        Dim m = Regex.Match(tag, "\s" & name & "=""([^""]*)""")
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function
End Class

' The site's database, for tests that set up bags and read what the form saved.
Public Module Db
    Public Const ConnectionString As String = "Host=127.0.0.1;Database=bloodbank;Username=bloodbank;Password=bloodbank"

    Public Function Query(sql As String, ParamArray pairs() As Object) As DataTable
        Using con As New NpgsqlConnection(ConnectionString), cmd As New NpgsqlCommand(sql, con)
            For i = 0 To pairs.Length - 1 Step 2
                cmd.Parameters.AddWithValue(CStr(pairs(i)), pairs(i + 1))
            Next
            con.Open()
            Dim dt As New DataTable
            dt.Load(cmd.ExecuteReader())
            Return dt
        End Using
    End Function

    Public Sub Execute(sql As String, ParamArray pairs() As Object)
        Query(sql, pairs)
    End Sub
End Module

Public Module Rows
    ' The footer's fields for a platelets row, as the pickers and the user fill them.
    Public Function Platelets(bagNo As String, Optional volume As String = "60") As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {
            {"txtComponentName", "Platelets"}, {"txtComponentNamehideList", "PLT"}, {"hidExpiryDayVal", "5"},
            {"txtComponentBagNo", bagNo}, {"txtComponentBloodVolume", volume}, {"txtBloodPer", "13"},
            {"txtComponentExpiryDate", Date.Today.AddDays(5).ToString("dd/MM/yyyy")}, {"txtSegmentNo", "SG1"},
            {"txtComponentRack", "101"}, {"hidComponentRack", "RK1"}, {"txtComponentRemarks", "clear"}}
    End Function

    ' The footer's fields a browser posts on OK after Edit of a platelets row given a new volume: the OK click enables
    ' the disabled bag number, blood % and expiry boxes, so these go too.
    Public Function EditedPlatelets(bagNo As String, volume As String, bloodPer As String) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {
            {"txtComponentBloodVolume", volume}, {"txtComponentBagNo", bagNo}, {"txtBloodPer", bloodPer},
            {"txtComponentExpiryDate", Date.Today.AddDays(5).ToString("dd/MM/yyyy")}}
    End Function

    ' The footer's fields for a packed RBC row.
    Public Function PackedRbc(bagNo As String) As Dictionary(Of String, String)
        Dim fields = Platelets(bagNo, "250")
        fields("txtComponentName") = "RBC" : fields("txtComponentNamehideList") = "RBC" : fields("hidExpiryDayVal") = "42"
        fields("txtTypeName") = "Packed" : fields("txtTypeNamehideList") = "PRBC" : fields("txtBloodPer") = "55"
        fields("txtComponentExpiryDate") = Date.Today.AddDays(42).ToString("dd/MM/yyyy")
        Return fields
    End Function
End Module
