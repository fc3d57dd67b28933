' The handler that answers the footer's pickers from the database.
Public Class LookupTests

    ''' <summary>
    ''' JSON keys come in the order Code, Name, Days. The prefix match ignores case, so "pl" finds
    ''' Platelets, and "10" yields both racks sorted by name.
    ''' </summary>
    <Theory>
    <InlineData("component", "pl", "[{""Code"":""PLT"",""Name"":""Platelets"",""Days"":5}]")>
    <InlineData("type", "pa", "[{""Code"":""PRBC"",""Name"":""Packed"",""Days"":0}]")>
    <InlineData("rack", "10", "[{""Code"":""RK1"",""Name"":""101"",""Days"":0},{""Code"":""RK2"",""Name"":""102"",""Days"":0}]")>
    Public Sub ThePickerListsTheEntriesThatBeginWithTheText(list As String, text As String, expected As String)
        Using client As New Net.Http.HttpClient
            Assert.Equal(expected, client.GetStringAsync(FormSession.SiteUrl & "SeperationLookup.ashx?list=" & list & "&text=" & text).Result)
        End Using
    End Sub

End Class
