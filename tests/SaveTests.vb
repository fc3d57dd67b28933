' Saving a separation, opening it again for editing, and the log of a failed load.
Public Class SaveTests

    ''' <summary>
    ''' Joins the header, so only rows that still have a header for the stock count, in sort order.
    ''' </summary>
    Private Shared Function SavedRows(id As String) As DataTable
        Return Db.Query("SELECT d.* FROM component_seperation_detail d JOIN component_seperation_header h ON h.bcsh_code = d.bcsd_header_code " &
                        "WHERE h.bcsh_stock_id = @Id ORDER BY d.bcsd_sort_order", "Id", "S" & id)
    End Function

    <Fact>
    Public Sub SavingStoresTheHeaderAndEachComponent()
        Dim form As New FormSession
        Dim id = form.OpenNewBag()
        form.Post("imgAdd", Rows.Platelets("CB1" & id))
        Dim rbc = Rows.PackedRbc("CB2" & id)
        ' The unformatted bag number picked for the RBC row is saved as bcsd_bag_no; the platelets
        ' row had none, so its bcsd_bag_no is empty.
        rbc("txtUnformattedBagNohideList") = "U2" & id
        form.Post("imgAdd", rbc)
        ' Ticking separation finished is what makes the save set bs_seperated.
        form.Post("btnRegistration", New Dictionary(Of String, String) From {{"chkSeperationFinished", "on"}})
        Assert.Contains("ShowSuccess();", form.Html)
        Assert.Empty(form.Errors())

        Dim header = Db.Query("SELECT * FROM component_seperation_header WHERE bcsh_stock_id = @Id", "Id", "S" & id).Rows.Cast(Of DataRow).Single()
        ' The process date is stored without a time, so it is compared with today as a DateOnly.
        Assert.Equal(DateOnly.FromDateTime(Date.Today), header("bcsh_processdate"))
        Assert.Equal("LT01", CStr(header("bcsh_processby")))
        Assert.Equal("U001", CStr(header("bcsh_user_code")))
        Dim saved = SavedRows(id).Rows
        Assert.Equal(2, saved.Count)
        ' The platelets row takes blood group OP from the stock and is saved with status NS.
        Assert.Equal({"PLT", "", "", "CB1" & id, "60", "13", "5", "clear", "RK1", "SG1", "OP", "NS"},
                     {"bcsd_component", "bcsd_type", "bcsd_bag_no", "bcsd_final_bag_no", "bcsd_volume", "bcsd_blood_per", "bcsd_expiry_days",
                      "bcsd_remarks", "bcsd_rack", "bcsd_segment_no", "bcsd_blood_group", "bcsd_status"}.Select(Function(c) saved(0)(c).ToString()))
        Assert.Equal({"RBC", "PRBC", "U2" & id, "CB2" & id, "250", "55", "42"},
                     {"bcsd_component", "bcsd_type", "bcsd_bag_no", "bcsd_final_bag_no", "bcsd_volume", "bcsd_blood_per", "bcsd_expiry_days"}.Select(Function(c) saved(1)(c).ToString()))
        ' Expiry is today + 42 days, and the bleeded date is today - 2, from the bag opened two
        ' days after bleeding.
        Assert.Equal(DateOnly.FromDateTime(Date.Today.AddDays(42)), saved(1)("bcsd_expiry_date"))
        Assert.Equal(DateOnly.FromDateTime(Date.Today.AddDays(-2)), saved(1)("bcsd_bleeded_date"))
        Assert.True(CBool(Db.Query("SELECT bs_seperated FROM blood_stock WHERE bs_stock_id = @Id", "Id", "S" & id).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub SavingChecksTheFormFirst()
        Dim form As New FormSession
        Dim id = form.OpenNewBag()
        ' Each case blanks one header field; the last fills both but has no rows, so the
        ' missing-components message appears.
        Dim cases = {("txtProcessedBy", "Processed by cannot be blank"), ("txtProcessedDate", "Processed date cannot be blank"),
                     ("", "Cannot be proceed since Components not included")}
        For Each c In cases
            Dim fields = New Dictionary(Of String, String) From {{"txtProcessedBy", "Anita Joseph"}, {"txtProcessedDate", Date.Today.ToString("dd/MM/yyyy")}}
            If c.Item1 <> "" Then fields(c.Item1) = ""
            form.Post("btnRegistration", fields)
            Assert.Equal({c.Item2}, form.Errors())
        Next
        form.Post("imgAdd", Rows.Platelets("CB1" & id))
        ' Posting a filled footer whose bag is already in the grid stops the save with the row's
        ' duplicate message and writes nothing.
        form.Post("btnRegistration", Rows.Platelets("CB1" & id))
        Assert.Equal({"Component already added"}, form.Errors())
        Assert.Equal(0, SavedRows(id).Rows.Count)
        form.Post("btnRegistration", New Dictionary(Of String, String) From {{"ChkInfections$0", "HBV"}, {"txtComponentName", ""}})
        ' The failing save reports the general message and leaves no rows, as its transaction
        ' rolls back.
        Assert.Equal({"Sorry, Unable to save...Something went wrong "}, form.Errors())
        Assert.Equal(0, SavedRows(id).Rows.Count)

        Dim expired As New FormSession
        expired.OpenNewBag(daysAgo:=40)
        expired.Post("btnRegistration")
        ' Saving an expired bag warns in wording that differs in case from the load-time warning.
        Assert.Equal({"Whole blood bag expired, Cannot be proceed"}, expired.Errors())
    End Sub

    <Fact>
    Public Sub ASavedSeparationOpensForEditingAndSavingReplacesIt()
        Dim form As New FormSession
        Dim id = form.OpenNewBag()
        form.Post("imgAdd", Rows.Platelets("CB1" & id, "60"))
        form.Post("imgAdd", Rows.Platelets("CB2" & id, "70"))
        ' The separation is saved with a processed date and technician that differ from the
        ' defaults, so reopening proves they come from the saved header.
        form.Post("btnRegistration", New Dictionary(Of String, String) From {{"txtProcessedDate", "14/12/2026"}, {"txtProcessedBy", "Rahul Menon"}, {"hidBleededBy", "LT02"}})

        Dim editing As New FormSession
        ' A separate session with its own cookie jar reopens the stock for editing; EditVal=1
        ' makes the next save replace the saved separation.
        editing.Open("processcode=S" & id & "&bagno=WB" & id & "&LoadingForEditing=yes&EditVal=1")
        Assert.Equal("14/12/2026", editing.Value("txtProcessedDate"))
        Assert.Equal("Rahul Menon", editing.Value("txtProcessedBy"))
        Assert.Equal({"CB1" & id, "CB2" & id}, editing.Values("hidBagNo"))
        ' 60 + 70 = 130, from the saved rows.
        Assert.Equal("130", editing.Value("hidTotalBloodUtrilized"))
        editing.Post("ctl02$imgEdit")
        editing.Post("imgAdd", Rows.EditedPlatelets("CB2" & id, "75", "17"))
        Assert.Empty(editing.Errors())
        editing.Post("ctl01$imgDelete")
        editing.Post("imgAdd", Rows.Platelets("CB3" & id, "80"))
        editing.Post("btnRegistration")
        Assert.Contains("ShowSuccess();", editing.Html)
        ' Only the new set remains: CB1 was deleted, CB2 edited to 75 and CB3 added with 80,
        ' because the old header was deleted and a new one written.
        Assert.Equal({"CB2" & id, "CB3" & id}, SavedRows(id).Rows.Cast(Of DataRow).Select(Function(r) r("bcsd_final_bag_no")))
        Assert.Equal({"75", "80"}, SavedRows(id).Rows.Cast(Of DataRow).Select(Function(r) r("bcsd_volume").ToString()))
    End Sub

    <Fact>
    Public Sub AnErrorInLoadingTheFormIsLogged()
        Dim form As New FormSession
        form.OpenNewBag()
        ' A unique bag number makes this run's log entry the only one the pattern can match.
        Dim bag = "NOSUCHBAG" & Guid.NewGuid().ToString("N")
        form.Open("processcode=NOSUCHSTOCK&bagno=" & bag & "&LoadingForEditing=no&EditVal=")
        ' The site writes its log under src/App_Data, reached from the test binaries' folder.
        Dim log = IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "../../../../src/App_Data/BloodBank.log"))
        ' The entry names the failing method and shows the request's query string after "Exception
        ' Path".
        Assert.Matches("Method : initializeData , Exception: .* Exception Path : \S*bagno=" & bag, log)
    End Sub

End Class
