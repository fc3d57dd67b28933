' The component grid of the form, driven by postbacks of the running site.
Public Class ComponentRowTests

    ''' <summary>
    ''' Two rows go in, and the total is the sum of their volumes, 60 + 250 = 310. The platelets row
    ''' has no type, so its type code is empty. Codes, expiry days and rack code come from the
    ''' pickers' hidden fields, so the rack shows RK1, not the typed 101.
    ''' </summary>
    <Fact>
    Public Sub AddingARowShowsItAndTheTotalFollows()
        Dim form As New FormSession
        Dim id = form.OpenNewBag()
        form.Post("imgAdd", Rows.Platelets("CB1" & id, "60"))
        form.Post("imgAdd", Rows.PackedRbc("CB2" & id))
        Assert.Empty(form.Errors())
        Assert.Equal({"Platelets", "RBC"}, form.Values("hidComponentName"))
        Assert.Equal({"PLT", "RBC"}, form.Values("hidComponentCode"))
        Assert.Equal({"", "PRBC"}, form.Values("hidTypeCode"))
        Assert.Equal({"CB1" & id, "CB2" & id}, form.Values("hidBagNo"))
        Assert.Equal({"60", "250"}, form.Values("hidComponentBloodVolume"))
        Assert.Equal({"5", "42"}, form.Values("hidExpiryPeriodDays"))
        Assert.Equal({"RK1", "RK1"}, form.Values("hidRackCode"))
        Assert.Equal("310", form.Value("hidTotalBloodUtrilized"))
    End Sub

    <Fact>
    Public Sub AddingARowChecksEachField()
        Dim form As New FormSession
        Dim id = form.OpenNewBag()
        Dim otherId = (New FormSession).OpenNewBag()
        ' Saves bag number SAVED plus id under another stock, so the duplicate check finds it.
        Db.Execute("WITH h AS (INSERT INTO component_seperation_header (bcsh_stock_id, bcsh_ho_code, bcsh_processdate, bcsh_processby, bcsh_active) " &
                   "VALUES (@Id, 'HO1', CURRENT_DATE, 'LT01', TRUE) RETURNING bcsh_code) " &
                   "INSERT INTO component_seperation_detail (bcsd_header_code, bcsd_sort_order, bcsd_final_bag_no) SELECT bcsh_code, 1, @Bag FROM h",
                   "Id", "S" & otherId, "Bag", "SAVED" & id)
        form.Post("imgAdd", Rows.Platelets("CB1" & id))
        Dim cases = {({"txtComponentName", ""}, "Component name cannot be blank"),
                     ({"txtComponentBagNo", ""}, "Bag number cannot be blank"),
                     ({"txtComponentBagNo", "SAVED" & id}, "Entered bag number already exists"),
                     ({"txtSegmentNo", ""}, "Segment number cannot be blank"),
                     ({"txtComponentRack", ""}, "Rack cannot be blank"),
                     ({"txtComponentBloodVolume", ""}, "Blood volume cannot be blank"),
                     ({"txtComponentBagNo", "CB1" & id}, "Component already added")}
        ' Each case starts from a valid platelets row with one field changed, so exactly one
        ' message is expected.
        For Each c In cases
            Dim fields = Rows.Platelets("CB2" & id)
            fields(c.Item1(0)) = c.Item1(1)
            form.Post("imgAdd", fields)
            Assert.Equal({c.Item2}, form.Errors())
            ' After any rejection, the page re-enables the bag number box by script.
            Assert.Contains("$('input[id*=txtComponentBagNo]').removeAttr('disabled');", form.Html)
        Next
        Dim rbc = Rows.PackedRbc("CB2" & id)
        rbc("txtTypeName") = ""
        form.Post("imgAdd", rbc)
        ' An RBC row without a type is refused, and after all these refusals the grid still holds
        ' only the first row.
        Assert.Equal({"Type cannot be blank if Component is RBC"}, form.Errors())
        Assert.Equal({"CB1" & id}, form.Values("hidBagNo"))
    End Sub

    <Fact>
    Public Sub EditingARowPutsItBackInTheSameRow()
        Dim form As New FormSession
        Dim id = form.OpenNewBag()
        form.Post("imgAdd", Rows.Platelets("CB1" & id))
        form.Post("imgAdd", Rows.Platelets("CB2" & id, "100"))
        ' ctl02 is the second grid row's button, as ctl01 is the first row's.
        form.Post("ctl02$imgEdit")
        Assert.Equal("CB2" & id, form.Value("txtComponentBagNo"))
        Assert.Equal("100", form.Value("txtComponentBloodVolume"))
        ' OK after Edit puts the row back in its place and marks it edited, so the total becomes
        ' 60 + 90 = 150.
        form.Post("imgAdd", Rows.EditedPlatelets("CB2" & id, "90", "20"))
        Assert.Equal({"CB1" & id, "CB2" & id}, form.Values("hidBagNo"))
        Assert.Equal({"60", "90"}, form.Values("hidComponentBloodVolume"))
        Assert.Equal({"0", "1"}, form.Values("hidEdited"))
        Assert.Equal("150", form.Value("hidTotalBloodUtrilized"))
    End Sub

    <Fact>
    Public Sub DeletingARowNumbersTheOthersAgain()
        Dim form As New FormSession
        Dim id = form.OpenNewBag()
        For i = 1 To 3
            form.Post("imgAdd", Rows.Platelets("CB" & i & id, CStr(i * 10)))
        Next
        ' The rows had volumes 10, 20 and 30; deleting the first leaves 20 + 30 = 50, with SLno
        ' numbered again from 1.
        form.Post("ctl01$imgDelete")
        Assert.Equal({"1", "2"}, form.Values("hidSLno"))
        Assert.Equal({"CB2" & id, "CB3" & id}, form.Values("hidBagNo"))
        Assert.Equal("50", form.Value("hidTotalBloodUtrilized"))
    End Sub

    <Fact>
    Public Sub ANewProcessedDateRecomputesTheExpiryDates()
        Dim form As New FormSession
        Dim id = form.OpenNewBag()
        form.Post("imgAdd", Rows.Platelets("CB1" & id))
        form.Post("imgAdd", Rows.PackedRbc("CB2" & id))
        form.Post("btnUpdateExpiryDate", New Dictionary(Of String, String) From {{"txtProcessedDate", "01/02/2027"}})
        ' Each expiry is the new processed date plus the row's expiry days: 01/02/2027 + 5 =
        ' 06/02/2027, and + 42 = 15/03/2027.
        Assert.Equal({"06/02/2027", "15/03/2027"}, form.Values("hidExpiryDate"))
    End Sub

    <Fact>
    Public Sub ClearReadsTheFormAgainWithAnEmptyGrid()
        Dim form As New FormSession
        Dim id = form.OpenNewBag()
        form.Post("imgAdd", Rows.Platelets("CB1" & id))
        ' Clear ignores the posted date and resets it to today, while the whole-blood bag number
        ' stays.
        form.Post("btnRegClear", New Dictionary(Of String, String) From {{"txtProcessedDate", "01/02/2027"}})
        Assert.Empty(form.Values("hidBagNo"))
        Assert.Equal("0", form.Value("hidTotalBloodUtrilized"))
        Assert.Equal(Date.Today.ToString("dd/MM/yyyy"), form.Value("txtProcessedDate"))
        Assert.Equal("WB" & id, form.Value("txtWholeBloodBagNo"))
    End Sub

End Class
