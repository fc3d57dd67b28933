' The form opened for a whole-blood bag that waits for separation.
Public Class OpenFormTests

    ''' <summary>
    ''' The stock row is seeded with volume 450.4, shown as 450, and rack 101. The bag expires 35
    ''' days after bleeding, and technician Anita Joseph with code LT01 fills processed-by.
    ''' </summary>
    <Fact>
    Public Sub OpeningTheFormShowsTheBagsData()
        Dim form As New FormSession
        Dim id = form.OpenNewBag(daysAgo:=2)
        Dim bleeded = Date.Today.AddDays(-2)
        Assert.Equal("S" & id, form.Value("txtStockID"))
        Assert.Equal("WB" & id, form.Value("txtWholeBloodBagNo"))
        Assert.Equal(bleeded.ToString("dd/MM/yyyy"), form.Value("txtBleededDate"))
        Assert.Equal("101", form.Value("txtRack"))
        Assert.Equal("450", form.Value("txtBloodVolume"))
        Assert.Equal(bleeded.AddDays(35).ToString("dd/MM/yyyy"), form.Value("txtExpiryDate"))
        Assert.Equal(Date.Today.ToString("dd/MM/yyyy"), form.Value("txtProcessedDate"))
        Assert.Equal("Anita Joseph", form.Value("txtProcessedBy"))
        Assert.Equal("LT01", form.Value("hidBleededBy"))
        Assert.Contains(">Hepatitis B</label>", form.Html)
        Assert.Contains(">Syphilis</label>", form.Html)
        ' The bag-number label follows the configured bag-number mode.
        Assert.Contains("$('span[id*=LBLbagno]').text(' (TYPE 1)')", form.Html)
        Assert.Empty(form.Errors())
    End Sub

    <Fact>
    Public Sub AnExpiredBagGivesTheWarning()
        Dim form As New FormSession
        ' A bag bleeded 40 days ago is past the 35-day shelf life, so opening the form warns.
        form.OpenNewBag(daysAgo:=40)
        Assert.Equal({"Whole Blood Bag Expired, Cannot Be Proceed"}, form.Errors())
    End Sub

End Class
