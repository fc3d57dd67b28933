Imports System.Drawing
Imports System.Data.SqlClient
Imports System.Data
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Class BloodBank_EnterWholeBloodBagSeperation
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs only on the first GET, so a postback keeps the processed-by values the user has typed.
    ''' The default lab technician for the session user pre-fills the processed-by display text, its
    ''' data-Name attribute and the hidden code in hidBleededBy. That hidden code is what
    ''' btnRegistration later sends as the header's ProcessBy. When the user has no default
    ''' technician the fields stay empty, and validateMandatoryData rejects a save with a blank
    ''' processed-by.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not Page.IsPostBack Then
            Dim dtLTinfo = New DataTable
            dtLTinfo = (New BloodBankBLL).GetDefaultLabTechnician(Trim(Session("UserCode")))

            If dtLTinfo.Rows.Count > 0 Then
                txtProcessedBy.Value = Trim(dtLTinfo.Rows(0).Item("LTC_DESC"))
                txtProcessedBy.Attributes.Add("data-Name", Trim(dtLTinfo.Rows(0).Item("LTC_DESC")))
                hidBleededBy.Value = Trim(dtLTinfo.Rows(0).Item("LT_CODE"))
            End If


            ' initializeData fills txtExpiryDate from the whole blood bag, so it must run before
            ' the expiry check below; otherwise the check would always see an empty field and
            ' skip.
            initializeData()

            ' The expiry warning is shown only for a new separation, meaning LoadingForEditing is
            ' present, not blank and not "yes"; bags opened for editing are never blocked here.
            ' The page expects LoadingForEditing to be in the request, because .Trim is called on
            ' it directly.
            If Request("LoadingForEditing").Trim.Length > 0 AndAlso Request("LoadingForEditing").Trim.ToLower <> "yes" Then
                If txtExpiryDate.Value <> "" Then
                    Dim GF As New GenFunction
                    Dim dtmExpiryDate As Date = Nothing
                    If Not GF.ConvertToDate(txtExpiryDate.Value.Trim(), dtmExpiryDate, "dd/MM/yyyy") Then
                        Throw New Exception("Invalid whole blood expiry date")
                    End If
                    ' The comparison is strict, so a bag whose expiry date is today still passes
                    ' and only a date before today shows the warning. The second script is wrapped
                    ' in document.ready so the close button exists in the DOM before it is
                    ' clicked.
                    If Now.Date > dtmExpiryDate Then
                        RunScript("ShowError('Warning','Whole Blood Bag Expired, Cannot Be Proceed');")
                        RunScript("$('#btnRegClose').click();", True)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Registers a JavaScript snippet to run on the client after this request. With addScriptTag
    ''' True the snippet is wrapped in $(document).ready, which is needed for scripts that touch
    ''' page elements. The script tags themselves always come from the last True argument of
    ''' RegisterClientScriptBlock.
    ''' </summary>
    Private Sub RunScript(ByVal Script As String, Optional ByVal addScriptTag As Boolean = False)
        If addScriptTag Then
            Script = "$(document).ready(function() {   " & Script & "});"
        End If
        ' ScriptManager ignores a second block registered under the same type and key. The key is
        ' therefore built from the current second plus a Rnd value, so several RunScript calls in
        ' one request each register their own block instead of only the first one running.
        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), Date.Now.ToString("yyyyMMddHHmmss") & Rnd(1500), Script, True)
    End Sub
    ''' <summary>
    ''' Loads the whole blood bag named in the query string into the header fields. In edit mode it
    ''' also loads the saved header and component rows; in new mode it binds an empty repeater. It
    ''' is called on the first load and again by the clear button. Any failure shows the exception
    ''' text, closes the dialog and logs the error.
    ''' </summary>
    Sub initializeData()
        Try
            Dim objBloodBankBLL As New BloodBankBLL
            Dim dtBulkSeperateBlood = New DataTable
            Dim dtHeader = New DataTable
            Dim dtDetails = New DataTable
            Dim GF As New GenFunction
            Dim strStockID = ""

            ' processcode is the stock id. It is copied both to the visible box and to hidStockID,
            ' which later feeds the header lookup, the duplicate bag check and the save call.
            If Request("processcode").Trim.Length > 0 Then
                txtStockID.Value = Request("processcode")
                hidStockID.Value = Request("processcode")
            End If

            If Not Request("bagno") Is Nothing Then
                If Request("bagno").Trim.Length > 0 Then
                    hidWholeBloodBagNo.Value = Request("bagno").Trim
                    txtWholeBloodBagNo.Value = Request("bagno").Trim
                End If
            End If

            ' The Boolean passed to RetrieveBulkWholeBlood follows edit mode. The same
            ' LoadingForEditing test recurs below to choose the row filter and the header/detail
            ' load, so all three must stay consistent.
            If Request("LoadingForEditing").Trim.ToLower = "yes" Then
                dtBulkSeperateBlood = objBloodBankBLL.RetrieveBulkWholeBlood(True, Trim(Session("HoCode")))
            Else
                dtBulkSeperateBlood = objBloodBankBLL.RetrieveBulkWholeBlood(False, Trim(Session("HoCode")))
            End If

            If dtBulkSeperateBlood.Rows.Count > 0 Then
                Dim dvBloodBags = New DataView
                dvBloodBags = dtBulkSeperateBlood.DefaultView
                ' In edit mode the bag is located by MasterBag alone; for a new separation both
                ' StockID and BagNo must match. Only row 0 of the filtered view is used. If
                ' nothing matches, indexing row 0 throws, and the Catch block shows the message
                ' and closes the dialog.
                If Request("LoadingForEditing").Trim.ToLower = "yes" Then
                    dvBloodBags.RowFilter = "MasterBag='" & Request("bagno").Trim & "'"
                Else
                    dvBloodBags.RowFilter = "StockID='" & Request("processcode").Trim & "' and BagNo='" & Request("bagno").Trim & "'"
                End If

                Dim ExpiryDaysOfWB = 0
                ' Expiry days for whole blood depend on the bag's blood group name and the
                ' session's HoCode. The number of days is added to the bleed date below.
                ExpiryDaysOfWB = objBloodBankBLL.GetWholeBloodExpiryDateDays(dvBloodBags(0).Item("BloodGroupName"), Trim(Session("HoCode")))
                Dim dtmDate As Date = Nothing

                strStockID = dvBloodBags(0).Item("StockID")

                GF.ConvertToDate(dvBloodBags(0).Item("BleededDate"), dtmDate, "dd/MM/yyyy")
                txtBleededDate.Value = GF.GetDateString(dvBloodBags(0).Item("BleededDate"), "dd/MM/yyyy")
                ' The blood group code is kept in hidWholeBloodGroup because the save stamps it on
                ' every component detail row.
                hidWholeBloodGroup.Value = dvBloodBags(0).Item("BloodGroupCode")
                ' A DBNull rack becomes an empty string so the text box never receives DBNull.
                txtRack.Value = IIf(IsDBNull(dvBloodBags(0).Item("Rack")), "", dvBloodBags(0).Item("Rack"))
                ' The volume is shown as a whole number. Math.Round rounds midpoints to even, so
                ' 449.6 gives 450, 449.5 gives 450 and 450.5 gives 450.
                txtBloodVolume.Value = Math.Round(dvBloodBags(0).Item("Volume"), 0)

                ' Whole blood expiry is the bleed date plus the group's expiry days; for example,
                ' a bleed date D with 35 days gives D+35 shown as dd/MM/yyyy. Date.Parse reads the
                ' stored value with the server's current culture, while the display format is
                ' fixed.
                dtmDate = Date.Parse(dvBloodBags(0).Item("BleededDate")).AddDays(ExpiryDaysOfWB)
                txtExpiryDate.Value = GF.GetDateString(dtmDate, "dd/MM/yyyy")

                ' The processed date defaults to today. In edit mode it is replaced below by the
                ' saved process date.
                dtmDate = Date.Today
                txtProcessedDate.Value = GF.GetDateString(dtmDate, "dd/MM/yyyy")

            End If

            ' A non-blank EditVal is kept in hidEditval; on save it is passed to
            ' InsertBloodComponentsSeperated in place of an empty string.
            If Request("EditVal").Trim.Length > 0 Then
                hidEditval.Value = Request("EditVal").Trim
            Else
                hidEditval.Value = ""
            End If

            ' In edit mode the saved header overwrites the processed date and processed-by, and
            ' both are disabled client-side. Session statusBaseControl set to "disabled" is the
            ' flag that the row commands and the save button read to disable these fields again
            ' after every postback.
            If Request("LoadingForEditing").Trim.ToLower = "yes" Then
                dtHeader = objBloodBankBLL.GetBloodComponentHeaderInfo(Trim(hidStockID.Value), True, Trim(Session("HoCode")))

                If dtHeader.Rows.Count > 0 Then
                    txtProcessedDate.Value = GF.GetDateString(dtHeader.Rows(0).Item("BCSH_PROCESSDATE"), "dd/MM/yyyy")
                    txtProcessedBy.Value = dtHeader.Rows(0).Item("LTC_DESC")
                    hidBleededBy.Value = dtHeader.Rows(0).Item("BCSH_PROCESSBY")
                    RunScript("$('#txtProcessedDate').attr('disabled', 'disabled');", True)
                    RunScript("$('#txtProcessedBy').attr('disabled', 'disabled');", True)
                    Session("statusBaseControl") = "disabled"
                End If

                ' Component details are looked up by the StockID of the matched whole blood row
                ' rather than hidStockID. The lookup is skipped when no row matched, and the empty
                ' table then binds nothing.
                If strStockID <> "" Then
                    dtDetails = objBloodBankBLL.GetBloodComponentSubDetailsInfo(strStockID.Trim, Trim(Session("HoCode")), "")
                End If

                If dtDetails.Rows.Count > 0 Then
                    rptItemSelection.DataSource = dtDetails
                    rptItemSelection.DataBind()

                    ' The total used volume is the sum of each bound row's volume; Val turns blank
                    ' or non-numeric text into 0, and such rows are skipped. For example, rows of
                    ' 250, 120 and blank give 370. The same summing loop follows every rebind in
                    ' rptItemSelection_ItemCommand.
                    hidTotalBloodUtrilized.Value = 0
                    Dim BloodUtrilized = 0

                    For i As Integer = 0 To rptItemSelection.Items.Count - 1
                        BloodUtrilized = Val(CType(rptItemSelection.Items(i).FindControl("hidComponentBloodVolume"), HtmlControls.HtmlInputHidden).Value)
                        If BloodUtrilized > 0 Then
                            hidTotalBloodUtrilized.Value = Val(hidTotalBloodUtrilized.Value) + BloodUtrilized
                        End If
                    Next

                End If

                Session("statusBaseControl") = "disabled"
                RunScript("$('#btnRegClose').focus();", True)

            Else
                ' A new separation starts with a repeater bound to an empty table. Only the header
                ' and footer are created, and the footer is where component rows are entered.
                ' statusBaseControl is cleared so the header fields stay editable.
                FillRepeater()

                hidTotalBloodUtrilized.Value = 0
                Session("statusBaseControl") = ""
                txtProcessedBy.Focus()
            End If
            ' Reloading infections clears any ticked boxes. BloodBagValidation re-emits the
            ' bag-number input mode, which has to be reapplied after every render.
            loadBloodInfections()
            BloodBagValidation()
        Catch ex As Exception
            ' JavaScriptStringEncode escapes the message so quotes or line breaks in it cannot
            ' break the single-quoted ShowError call.
            RunScript("ShowError('Warning','" & System.Web.HttpUtility.JavaScriptStringEncode(ex.Message) & "');")
            RunScript("$('#btnRegClose').click();", True)
            Dim objGenFunction As GenFunction = New GenFunction
            objGenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                        & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Binds the repeater to a schema-only table whose column names match the fields the repeater
    ''' template reads. It returns True on success. On an exception it logs and returns False, which
    ''' the caller in initializeData does not check.
    ''' </summary>
    Private Function FillRepeater() As Boolean
        Try
            Dim dtBindData As DataTable = New DataTable()
            dtBindData.Columns.Add("SLno")
            dtBindData.Columns.Add("ComponentName")
            dtBindData.Columns.Add("ComponentCode")
            dtBindData.Columns.Add("TypeName")
            dtBindData.Columns.Add("TypeCode")
            dtBindData.Columns.Add("BagNo")
            dtBindData.Columns.Add("RackName")
            dtBindData.Columns.Add("RackCode")
            dtBindData.Columns.Add("BloodVolume")
            dtBindData.Columns.Add("BloodPer")
            dtBindData.Columns.Add("ExpiryDate")
            dtBindData.Columns.Add("ExpiryPeriodDays")
            dtBindData.Columns.Add("SegmentNo")
            dtBindData.Columns.Add("Remarks")
            rptItemSelection.DataSource = dtBindData
            rptItemSelection.DataBind()

            Return True
        Catch ex As Exception
            Dim objGenFunction As GenFunction = New GenFunction
            objGenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                        & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Recomputes component expiry dates from the processed date, both for the footer entry row and
    ''' for every row already added. The processed date is parsed with en-GB rules, that is
    ''' dd/MM/yyyy, and text that does not parse throws here with no local handler.
    ''' </summary>
    Protected Sub btnUpdateExpiryDate_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnUpdateExpiryDate.ServerClick

        Dim enGB As System.Globalization.DateTimeFormatInfo = System.Globalization.CultureInfo.CreateSpecificCulture("en-GB").DateTimeFormat
        Dim formattedDateGB As Date = Convert.ToDateTime(txtProcessedDate.Value.Trim, enGB)
        Dim dtmExpiryDate As Date = Nothing

        Dim ExpityDaysOfComponent As Integer

        Dim GF As New GenFunction()

        ' The repeater's last child control holds the footer entry fields. Its first child is
        ' searched by id for the inputs of the row being typed.
        Dim RepeaterItem = rptItemSelection.Controls(rptItemSelection.Controls.Count - 1).Controls(0)
        Dim ComponentLength = CType(RepeaterItem.FindControl("txtComponentName"), WebControls.TextBox).Text.Trim.Length
        Dim ExpiryDateLength = CType(RepeaterItem.FindControl("txtComponentExpiryDate"), WebControls.TextBox).Text.Trim.Length
        Dim ExpiryDays As Integer = Val(CType(RepeaterItem.FindControl("hidExpiryDayVal"), HtmlControls.HtmlInputHidden).Value)

        ' The footer expiry is recomputed only when the component name, an existing expiry text
        ' and a positive expiry-day count are all present; otherwise it is cleared. For example,
        ' processed date P with 5 expiry days gives P+5.
        If ComponentLength > 0 And ExpiryDateLength > 0 And ExpiryDays > 0 Then
            dtmExpiryDate = formattedDateGB.AddDays(Val(CType(RepeaterItem.FindControl("hidExpiryDayVal"), HtmlControls.HtmlInputHidden).Value))

            CType(RepeaterItem.FindControl("txtComponentExpiryDate"), WebControls.TextBox).Text = GF.GetDateString(dtmExpiryDate, "dd/MM/yyyy")
        Else
            CType(RepeaterItem.FindControl("txtComponentExpiryDate"), WebControls.TextBox).Text = ""
        End If
        RepeaterItem = Nothing
        ' Each added row's expiry becomes the processed date plus its own stored ExpiryPeriodDays.
        ' The result is written to both the hidden field that the save reads and the visible
        ' label. The days value is converted implicitly to Integer, so a blank or non-numeric
        ' value raises a conversion error.
        If rptItemSelection.Items.Count > 0 Then
            For i As Integer = 0 To rptItemSelection.Items.Count - 1
                dtmExpiryDate = Nothing
                ExpityDaysOfComponent = CType(rptItemSelection.Items(i).FindControl("hidExpiryPeriodDays"), System.Web.UI.HtmlControls.HtmlInputHidden).Value
                dtmExpiryDate = formattedDateGB.AddDays(ExpityDaysOfComponent)
                CType(rptItemSelection.Items(i).FindControl("hidExpiryDate"), System.Web.UI.HtmlControls.HtmlInputHidden).Value = GF.GetDateString(dtmExpiryDate, "dd/MM/yyyy")
                CType(rptItemSelection.Items(i).FindControl("LBLexpiryDate"), System.Web.UI.WebControls.Label).Text = GF.GetDateString(dtmExpiryDate, "dd/MM/yyyy")
                CType(rptItemSelection.Items(i).FindControl("hidExpiryPeriodDays"), System.Web.UI.HtmlControls.HtmlInputHidden).Value = ExpityDaysOfComponent
            Next
        End If

        ' The type box is mandatory and enabled only for an RBC component. Server rendering does
        ' not keep that client-side state, so the scripts restore it after this postback.
        If CType(rptItemSelection.Controls(rptItemSelection.Controls.Count - 1).Controls(0).FindControl("txtComponentName"), WebControls.TextBox).Text.Trim.ToUpper = "RBC" Then
            RunScript("$('#rptItemSelection_txtTypeName').addClass('Mandatory');$('#rptItemSelection_txtTypeName').removeAttr('disabled');", True)
            RunScript("$('#rptItemSelection_txtTypeName').attr('placeholder', 'Type');$('#rptItemSelection_txtTypeName').css('color', 'black');", True)
        End If
        ' Focus moves to the component name once processed-by is filled; otherwise it returns to
        ' processed-by.
        If txtProcessedBy.Value.Trim.Length > 0 Then
            CType(rptItemSelection.Controls(rptItemSelection.Controls.Count - 1).Controls(0).FindControl("txtComponentName"), WebControls.TextBox).Focus()
        Else
            txtProcessedBy.Value = ""
            txtProcessedBy.Focus()
        End If
    End Sub


    Sub clear()

    End Sub

    ''' <summary>
    ''' Handles the add, delete and edit commands of the component grid. Each command rebuilds a
    ''' DataTable from the hidden fields of every bound item and rebinds it. This means the rows
    ''' exist only in the rendered controls between postbacks. The Edited and UnformattedBagNo
    ''' columns exist here in addition to FillRepeater's schema.
    ''' </summary>
    Protected Sub rptItemSelection_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rptItemSelection.ItemCommand
        Try
            Dim objBloodBankBLL As New BloodBankBLL
            Dim Row As DataRow
            Dim BloodUtrilized = 0
            Dim LastSlno As Integer = 0
            Dim Added As Boolean = False
            Dim childtable As New DataTable
            Dim objresult As Object

            childtable.Columns.Add("SLno")
            childtable.Columns.Add("ComponentName")
            childtable.Columns.Add("ComponentCode")
            childtable.Columns.Add("TypeName")
            childtable.Columns.Add("TypeCode")
            childtable.Columns.Add("BagNo")
            childtable.Columns.Add("RackName")
            childtable.Columns.Add("RackCode")
            childtable.Columns.Add("UnformattedBagNo")
            childtable.Columns.Add("BloodVolume")
            childtable.Columns.Add("BloodPer")
            childtable.Columns.Add("ExpiryDate")
            childtable.Columns.Add("ExpiryPeriodDays")
            childtable.Columns.Add("SegmentNo")
            childtable.Columns.Add("Remarks")
            childtable.Columns.Add("Edited")

            ' ViewState Added is reset on every command and set to "Y" only when AddRow succeeds.
            ' btnRegistration reads it right after calling this handler, to tell whether the
            ' footer row was actually committed.
            Me.ViewState("Added") = ""

            ' Session statusBaseControl is expected to have been set by initializeData on first
            ' load. Reading it with ToString assumes the value is present.
            If Session("statusBaseControl").ToString = "disabled" Then
                Added = True
            End If

            Select Case e.CommandName
                Case "AddRow"

                    Dim RepeaterItem = rptItemSelection.Controls(rptItemSelection.Controls.Count - 1).Controls(0)

                    ' The AddRow checks run in a fixed order: name, RBC type, bag number, bag
                    ' already in stock, segment, rack, volume. The first failure warns, focuses
                    ' the field, reapplies the bag-number mode and exits, leaving ViewState Added
                    ' empty.
                    If CType(RepeaterItem.FindControl("txtComponentName"), WebControls.TextBox).Text.Trim = "" Then
                        RunScript("ShowError('Warning','Component name cannot be blank');")
                        CType(RepeaterItem.FindControl("txtComponentName"), WebControls.TextBox).Focus()
                        BloodBagValidation()
                        Exit Sub
                    End If
                    If CType(RepeaterItem.FindControl("txtComponentName"), WebControls.TextBox).Text.Trim.ToUpper = "RBC" And CType(RepeaterItem.FindControl("txtTypeName"), WebControls.TextBox).Text = "" Then
                        RunScript("ShowError('Warning','Type cannot be blank if Component is RBC');")
                        RunScript("$('#rptItemSelection_txtTypeName').val('');$('#rptItemSelection_txtTypeName').addClass('Mandatory');$('#rptItemSelection_txtTypeName').removeAttr('disabled');", True)
                        RunScript("$('#rptItemSelection_txtTypeName').attr('placeholder', 'Type');$('#rptItemSelection_txtTypeName').css('color', 'black');", True)
                        RunScript("$('#rptItemSelection_txtTypeName').focus(); $('#rptItemSelection_txtTypeName').click();", True)
                        CType(RepeaterItem.FindControl("txtTypeName"), WebControls.TextBox).Focus()
                        BloodBagValidation()
                        Exit Sub
                    End If
                    If CType(RepeaterItem.FindControl("txtComponentBagNo"), WebControls.TextBox).Text.Trim = "" Then
                        RunScript("ShowError('Warning','Bag number cannot be blank');")
                        CType(RepeaterItem.FindControl("txtComponentBagNo"), WebControls.TextBox).Focus()
                        BloodBagValidation()
                        Exit Sub
                    End If
                    ' ConfirmWhetherBagNumExists is checked against the stock id with the "cb"
                    ' argument. Only a trimmed result of exactly "Y" blocks the add, so an empty
                    ' result lets it through.
                    objresult = objBloodBankBLL.ConfirmWhetherBagNumExists(CType(RepeaterItem.FindControl("txtComponentBagNo"), WebControls.TextBox).Text.Trim, "cb", Trim(hidStockID.Value))
                    If Len(objresult.ToString.Trim) > 0 Then
                        If objresult.ToString.Trim = "Y" Then
                            RunScript("ShowError('Warning','Entered bag number already exists');")
                            CType(RepeaterItem.FindControl("txtComponentBagNo"), WebControls.TextBox).Focus()
                            BloodBagValidation()
                            Exit Sub
                        End If
                    End If
                    If CType(RepeaterItem.FindControl("txtSegmentNo"), WebControls.TextBox).Text.Trim = "" Then
                        RunScript("ShowError('Warning','Segment number cannot be blank');")
                        CType(RepeaterItem.FindControl("txtSegmentNo"), WebControls.TextBox).Focus()
                        BloodBagValidation()
                        Exit Sub
                    End If
                    If CType(RepeaterItem.FindControl("txtComponentRack"), WebControls.TextBox).Text.Trim = "" Then
                        RunScript("ShowError('Warning','Rack cannot be blank');")
                        If CType(RepeaterItem.FindControl("txtComponentName"), WebControls.TextBox).Text.Trim.ToUpper = "RBC" Then
                            RunScript("$('#rptItemSelection_txtTypeName').addClass('Mandatory');$('#rptItemSelection_txtTypeName').removeAttr('disabled');", True)
                            RunScript("$('#rptItemSelection_txtTypeName').attr('placeholder', 'Type');$('#rptItemSelection_txtTypeName').css('color', 'black');", True)
                        End If
                        CType(RepeaterItem.FindControl("txtComponentRack"), WebControls.TextBox).Focus()
                        BloodBagValidation()
                        Exit Sub
                    End If
                    If CType(RepeaterItem.FindControl("txtComponentBloodVolume"), WebControls.TextBox).Text.Trim = "" Then
                        RunScript("ShowError('Warning','Blood volume cannot be blank');")
                        If CType(RepeaterItem.FindControl("txtComponentName"), WebControls.TextBox).Text.Trim.ToUpper = "RBC" Then
                            RunScript("$('#rptItemSelection_txtTypeName').addClass('Mandatory');$('#rptItemSelection_txtTypeName').removeAttr('disabled');", True)
                            RunScript("$('#rptItemSelection_txtTypeName').attr('placeholder', 'Type');$('#rptItemSelection_txtTypeName').css('color', 'black');", True)
                        End If
                        CType(RepeaterItem.FindControl("txtComponentBloodVolume"), WebControls.TextBox).Focus()
                        BloodBagValidation()
                        Exit Sub
                    End If
                    RepeaterItem = Nothing
                    With rptItemSelection
                        childtable.Clear()
                        ' Existing rows are copied from their hidden fields and renumbered 1..n in
                        ' display order. This renumbering is why SLno values stay contiguous after
                        ' deletes.
                        For i As Integer = 0 To rptItemSelection.Items.Count - 1
                            Row = childtable.NewRow()
                            LastSlno += 1
                            Row("SLno") = LastSlno
                            Row("ComponentCode") = CType(.Items(i).FindControl("hidComponentCode"), HtmlControls.HtmlInputHidden).Value
                            Row("ComponentName") = CType(.Items(i).FindControl("hidComponentName"), HtmlControls.HtmlInputHidden).Value
                            Row("TypeCode") = CType(.Items(i).FindControl("hidTypeCode"), HtmlControls.HtmlInputHidden).Value
                            Row("TypeName") = CType(.Items(i).FindControl("hidTypeName"), HtmlControls.HtmlInputHidden).Value
                            Row("BagNo") = CType(.Items(i).FindControl("hidBagNo"), HtmlControls.HtmlInputHidden).Value
                            Row("UnformattedBagNo") = CType(.Items(i).FindControl("hidUnformattedBagNo"), HtmlControls.HtmlInputHidden).Value
                            Row("RackCode") = CType(.Items(i).FindControl("hidRackCode"), HtmlControls.HtmlInputHidden).Value
                            Row("RackName") = CType(.Items(i).FindControl("hidRackName"), HtmlControls.HtmlInputHidden).Value
                            Row("BloodVolume") = Val(CType(.Items(i).FindControl("hidComponentBloodVolume"), HtmlControls.HtmlInputHidden).Value)
                            Row("BloodPer") = Val(CType(.Items(i).FindControl("HidBloodPer"), HtmlControls.HtmlInputHidden).Value)
                            Row("ExpiryDate") = CType(.Items(i).FindControl("hidExpiryDate"), HtmlControls.HtmlInputHidden).Value
                            Row("ExpiryPeriodDays") = CType(.Items(i).FindControl("hidExpiryPeriodDays"), HtmlControls.HtmlInputHidden).Value
                            Row("SegmentNo") = CType(.Items(i).FindControl("hidSegmentNo"), HtmlControls.HtmlInputHidden).Value
                            Row("Remarks") = CType(.Items(i).FindControl("hidRemarks"), HtmlControls.HtmlInputHidden).Value
                            Row("Edited") = CType(.Items(i).FindControl("hidEdited"), HtmlControls.HtmlInputHidden).Value
                            LastSlno = CType(Row("SLno"), Integer)
                            childtable.Rows.Add(Row)
                        Next
                    End With

                    RepeaterItem = rptItemSelection.Controls(rptItemSelection.Controls.Count - 1).Controls(0)

                    ' Three outcomes are possible. If the footer carries the SLno of an existing
                    ' row and hdnMode is "E", set by EditRow, that row is updated in place and
                    ' marked Edited=1. Otherwise, if no row has the same bag number, a new row
                    ' gets SLno n+1 and Edited=0; for example, with 3 rows the new one is 4.
                    ' Otherwise the add is refused as a duplicate.
                    If Not childtable.Select("SLno='" & CType(RepeaterItem.FindControl("hidFootItemSlno"), HtmlControls.HtmlInputHidden).Value & "'").Count = 0 And hdnMode.Value = "E" Then
                        hdnMode.Value = ""
                        Row = childtable.Select("SLno='" & CType(RepeaterItem.FindControl("hidFootItemSlno"), HtmlControls.HtmlInputHidden).Value & "'").FirstOrDefault
                        Row("Edited") = 1
                    ElseIf childtable.Select("BagNo='" & CType(RepeaterItem.FindControl("txtComponentBagNo"), WebControls.TextBox).Text & "'").Count = 0 Then
                        Row = childtable.NewRow()
                        LastSlno += 1
                        Row("Edited") = 0
                        Row("SlNo") = LastSlno
                    Else
                        RunScript("ShowError('Warning','Component already added');")
                        CType(RepeaterItem.FindControl("txtComponentName"), WebControls.TextBox).Focus()

                        If CType(RepeaterItem.FindControl("txtComponentName"), WebControls.TextBox).Text.Trim.ToUpper = "RBC" Then
                            RunScript("$('#rptItemSelection_txtTypeName').addClass('Mandatory');$('#rptItemSelection_txtTypeName').removeAttr('disabled');", True)
                            RunScript("$('#rptItemSelection_txtTypeName').attr('placeholder', 'Type');$('#rptItemSelection_txtTypeName').css('color', 'black');", True)
                        End If
                        BloodBagValidation()
                        Exit Sub
                    End If

                    ' The footer values fill whichever Row was chosen above: either the existing
                    ' row being edited or the new row. Codes come from the hidden list fields
                    ' paired with each text box, and volume and percentage go through Val, so a
                    ' blank becomes 0.
                    Row("ComponentCode") = CType(RepeaterItem.FindControl("txtComponentNamehideList"), HtmlControls.HtmlInputHidden).Value
                    Row("ComponentName") = CType(RepeaterItem.FindControl("txtComponentName"), WebControls.TextBox).Text
                    Row("TypeCode") = CType(RepeaterItem.FindControl("txtTypeNamehideList"), HtmlControls.HtmlInputHidden).Value
                    Row("TypeName") = CType(RepeaterItem.FindControl("txtTypeName"), WebControls.TextBox).Text
                    Row("BagNo") = CType(RepeaterItem.FindControl("txtComponentBagNo"), WebControls.TextBox).Text
                    Row("UnformattedBagNo") = CType(RepeaterItem.FindControl("txtUnformattedBagNohideList"), HtmlControls.HtmlInputHidden).Value
                    Row("BloodVolume") = Val(CType(RepeaterItem.FindControl("txtComponentBloodVolume"), WebControls.TextBox).Text)
                    Row("RackCode") = CType(RepeaterItem.FindControl("hidComponentRack"), HtmlControls.HtmlInputHidden).Value
                    Row("RackName") = CType(RepeaterItem.FindControl("txtComponentRack"), WebControls.TextBox).Text
                    Row("BloodPer") = Val(CType(RepeaterItem.FindControl("txtBloodPer"), WebControls.TextBox).Text)
                    Row("ExpiryDate") = CType(RepeaterItem.FindControl("txtComponentExpiryDate"), WebControls.TextBox).Text
                    Row("ExpiryPeriodDays") = CType(RepeaterItem.FindControl("hidExpiryDayVal"), HtmlControls.HtmlInputHidden).Value
                    Row("SegmentNo") = CType(RepeaterItem.FindControl("txtSegmentNo"), WebControls.TextBox).Text
                    Row("Remarks") = CType(RepeaterItem.FindControl("txtComponentRemarks"), WebControls.TextBox).Text
                    LastSlno = CType(Row("SLno"), Integer)

                    ' The row is appended only when the footer SLno matches no existing row. In
                    ' the edit branch Row already belongs to the table and has been changed in
                    ' place, so adding it again is skipped.
                    If childtable.Select("SLno='" & CType(RepeaterItem.FindControl("hidFootItemSlno"), HtmlControls.HtmlInputHidden).Value & "'").Count = 0 Then
                        childtable.Rows.Add(Row)
                    End If
                    childtable.AcceptChanges()

                    rptItemSelection.DataSource = childtable
                    rptItemSelection.DataBind()

                    hidTotalBloodUtrilized.Value = 0
                    BloodUtrilized = 0

                    For i = 0 To rptItemSelection.Items.Count - 1
                        BloodUtrilized = Val(CType(rptItemSelection.Items(i).FindControl("hidComponentBloodVolume"), HtmlControls.HtmlInputHidden).Value)
                        If BloodUtrilized > 0 Then
                            hidTotalBloodUtrilized.Value = Val(hidTotalBloodUtrilized.Value) + BloodUtrilized
                        End If
                    Next

                    ' Marking Added as "Y" lets a save that triggered this add continue. Focus and
                    ' a click go back to the new footer's component name so the next entry can
                    ' start.
                    Me.ViewState("Added") = "Y"
                    rptItemSelection.Controls(rptItemSelection.Controls.Count - 1).Controls(0).FindControl("txtComponentName").Focus()
                    RunScript("$('#rptItemSelection_txtComponentName').click();")

                    ' In edit mode the header fields and the dictionary panel are disabled again,
                    ' because this postback re-renders them enabled.
                    If Session("statusBaseControl").ToString = "disabled" Then
                        RunScript("$('#txtProcessedDate').attr('disabled', 'disabled');", True)
                        RunScript("$('#txtProcessedBy').attr('disabled', 'disabled');", True)
                        RunScript("$('#divDictionary').hide();", True)
                    End If

                    RepeaterItem = Nothing

                ' Every row except the one whose hidSLno equals the command argument is kept, and
                ' the kept rows are renumbered from 1. For example, deleting row 2 of 3 turns the
                ' old row 3 into row 2.
                Case "DeleteRow"
                    With rptItemSelection
                        childtable.Clear()
                        For i As Integer = 0 To rptItemSelection.Items.Count - 1
                            If e.CommandArgument <> CType(.Items(i).FindControl("hidSLno"), HtmlControls.HtmlInputHidden).Value Then
                                Row = childtable.NewRow()
                                LastSlno += 1
                                Row("SlNo") = LastSlno
                                Row("ComponentCode") = CType(.Items(i).FindControl("hidComponentCode"), HtmlControls.HtmlInputHidden).Value
                                Row("ComponentName") = CType(.Items(i).FindControl("hidComponentName"), HtmlControls.HtmlInputHidden).Value
                                Row("TypeCode") = CType(.Items(i).FindControl("hidTypeCode"), HtmlControls.HtmlInputHidden).Value
                                Row("TypeName") = CType(.Items(i).FindControl("hidTypeName"), HtmlControls.HtmlInputHidden).Value
                                Row("BagNo") = CType(.Items(i).FindControl("hidBagNo"), HtmlControls.HtmlInputHidden).Value
                                Row("UnformattedBagNo") = CType(.Items(i).FindControl("hidUnformattedBagNo"), HtmlControls.HtmlInputHidden).Value
                                Row("RackCode") = CType(.Items(i).FindControl("hidRackCode"), HtmlControls.HtmlInputHidden).Value
                                Row("RackName") = CType(.Items(i).FindControl("hidRackName"), HtmlControls.HtmlInputHidden).Value
                                Row("BloodVolume") = Val(CType(.Items(i).FindControl("hidComponentBloodVolume"), HtmlControls.HtmlInputHidden).Value)
                                Row("BloodPer") = Val(CType(.Items(i).FindControl("HidBloodPer"), HtmlControls.HtmlInputHidden).Value)
                                Row("ExpiryDate") = CType(.Items(i).FindControl("hidExpiryDate"), HtmlControls.HtmlInputHidden).Value
                                Row("ExpiryPeriodDays") = CType(.Items(i).FindControl("hidExpiryPeriodDays"), HtmlControls.HtmlInputHidden).Value
                                Row("Remarks") = CType(.Items(i).FindControl("hidRemarks"), HtmlControls.HtmlInputHidden).Value
                                Row("SegmentNo") = CType(.Items(i).FindControl("hidSegmentNo"), HtmlControls.HtmlInputHidden).Value
                                Row("Edited") = CType(.Items(i).FindControl("hidEdited"), HtmlControls.HtmlInputHidden).Value
                                childtable.Rows.Add(Row)
                            End If
                        Next
                    End With
                    childtable.AcceptChanges()
                    rptItemSelection.DataSource = childtable
                    rptItemSelection.DataBind()

                    hidTotalBloodUtrilized.Value = 0
                    BloodUtrilized = 0

                    For i = 0 To rptItemSelection.Items.Count - 1
                        BloodUtrilized = Val(CType(rptItemSelection.Items(i).FindControl("hidComponentBloodVolume"), HtmlControls.HtmlInputHidden).Value)
                        If BloodUtrilized > 0 Then
                            hidTotalBloodUtrilized.Value = Val(hidTotalBloodUtrilized.Value) + BloodUtrilized
                        End If
                    Next
                ' Copies the chosen row's values into the footer inputs, including
                ' hidFootItemSlno, and sets hdnMode to "E". The next AddRow then updates that row
                ' instead of appending. The row stays in the grid until then, and the repeater is
                ' not rebound here.
                Case "EditRow"
                    hdnMode.Value = "E"
                    With rptItemSelection
                        childtable.Clear()
                        For i As Integer = 0 To rptItemSelection.Items.Count - 1
                            If e.CommandArgument = CType(.Items(i).FindControl("hidSLno"), HtmlControls.HtmlInputHidden).Value Then

                                Dim RepeaterItem = rptItemSelection.Controls(rptItemSelection.Controls.Count - 1).Controls(0)

                                ' childtable was cleared above and gets no rows in this branch, so
                                ' this filter finds nothing and the footer is filled for the
                                ' matching row.
                                If childtable.Select("ComponentName='" & CType(RepeaterItem.FindControl("txtComponentName"), WebControls.TextBox).Text & "'").Count = 0 Then
                                    CType(RepeaterItem.FindControl("txtComponentNameactiveList"), HtmlControls.HtmlInputHidden).Value = CType(rptItemSelection.Items(i).FindControl("hidComponentName"), HtmlControls.HtmlInputHidden).Value
                                    CType(RepeaterItem.FindControl("txtComponentName"), WebControls.TextBox).Text = CType(rptItemSelection.Items(i).FindControl("hidComponentName"), HtmlControls.HtmlInputHidden).Value

                                    CType(RepeaterItem.FindControl("txtComponentNamehideList"), HtmlControls.HtmlInputHidden).Value = CType(rptItemSelection.Items(i).FindControl("hidComponentCode"), HtmlControls.HtmlInputHidden).Value
                                    CType(RepeaterItem.FindControl("txtTypeNameactiveList"), HtmlControls.HtmlInputHidden).Value = CType(rptItemSelection.Items(i).FindControl("hidTypeName"), HtmlControls.HtmlInputHidden).Value
                                    CType(RepeaterItem.FindControl("txtTypeName"), WebControls.TextBox).Text = CType(rptItemSelection.Items(i).FindControl("hidTypeName"), HtmlControls.HtmlInputHidden).Value

                                    CType(RepeaterItem.FindControl("txtTypeNamehideList"), HtmlControls.HtmlInputHidden).Value = CType(rptItemSelection.Items(i).FindControl("hidTypeCode"), HtmlControls.HtmlInputHidden).Value
                                    CType(RepeaterItem.FindControl("txtComponentBagNo"), WebControls.TextBox).Text = CType(rptItemSelection.Items(i).FindControl("hidBagNo"), HtmlControls.HtmlInputHidden).Value
                                    CType(RepeaterItem.FindControl("txtUnformattedBagNohideList"), HtmlControls.HtmlInputHidden).Value = CType(rptItemSelection.Items(i).FindControl("hidUnformattedBagNo"), HtmlControls.HtmlInputHidden).Value
                                    CType(RepeaterItem.FindControl("txtComponentRack"), WebControls.TextBox).Text = CType(rptItemSelection.Items(i).FindControl("hidRackName"), HtmlControls.HtmlInputHidden).Value
                                    CType(RepeaterItem.FindControl("hidComponentRack"), HtmlControls.HtmlInputHidden).Value = CType(rptItemSelection.Items(i).FindControl("hidRackCode"), HtmlControls.HtmlInputHidden).Value
                                    CType(RepeaterItem.FindControl("txtComponentBloodVolume"), WebControls.TextBox).Text = CType(rptItemSelection.Items(i).FindControl("hidComponentBloodVolume"), HtmlControls.HtmlInputHidden).Value
                                    CType(RepeaterItem.FindControl("txtBloodPer"), WebControls.TextBox).Text = CType(rptItemSelection.Items(i).FindControl("HidBloodPer"), HtmlControls.HtmlInputHidden).Value
                                    CType(RepeaterItem.FindControl("txtComponentExpiryDate"), WebControls.TextBox).Text = CType(rptItemSelection.Items(i).FindControl("hidExpiryDate"), HtmlControls.HtmlInputHidden).Value
                                    CType(RepeaterItem.FindControl("hidExpiryDayVal"), HtmlControls.HtmlInputHidden).Value = CType(rptItemSelection.Items(i).FindControl("hidExpiryPeriodDays"), HtmlControls.HtmlInputHidden).Value
                                    CType(RepeaterItem.FindControl("hidFootItemSlno"), HtmlControls.HtmlInputHidden).Value = CType(rptItemSelection.Items(i).FindControl("hidSLno"), HtmlControls.HtmlInputHidden).Value
                                    CType(RepeaterItem.FindControl("txtSegmentNo"), WebControls.TextBox).Text = CType(rptItemSelection.Items(i).FindControl("hidSegmentNo"), HtmlControls.HtmlInputHidden).Value
                                    CType(RepeaterItem.FindControl("hidSegmentNo"), HtmlControls.HtmlInputHidden).Value = CType(rptItemSelection.Items(i).FindControl("hidSegmentNo"), HtmlControls.HtmlInputHidden).Value
                                    CType(RepeaterItem.FindControl("txtComponentRemarks"), WebControls.TextBox).Text = CType(rptItemSelection.Items(i).FindControl("hidRemarks"), HtmlControls.HtmlInputHidden).Value
                                End If

                                RepeaterItem = Nothing
                            End If
                        Next
                    End With

                    ' Added mirrors the edit-mode session flag. The header fields and dictionary
                    ' panel are disabled again, because this postback re-renders them.
                    If Added Then
                        RunScript("$('#txtProcessedDate').attr('disabled', 'disabled');", True)
                        RunScript("$('#txtProcessedBy').attr('disabled', 'disabled');", True)
                        RunScript("$('#divDictionary').hide();", True)
                    End If

                    If CType(rptItemSelection.Controls(rptItemSelection.Controls.Count - 1).Controls(0).FindControl("txtComponentName"), WebControls.TextBox).Text.Trim.ToUpper = "RBC" Then
                        RunScript("$('#rptItemSelection_txtTypeName').addClass('Mandatory');$('#rptItemSelection_txtTypeName').removeAttr('disabled');", True)
                        RunScript("$('#rptItemSelection_txtTypeName').attr('placeholder', 'Type');$('#rptItemSelection_txtTypeName').css('color', 'black');", True)
                    End If

                    RunScript("$('#rptItemSelection_txtComponentName').focus();", True)

            End Select
            ' The bag-number input mode is reapplied after every command, because the repeater's
            ' re-rendered inputs lose the client-side disabled and keypress settings.
            BloodBagValidation()
        Catch ex As Exception
            ' Errors are shown encoded for the JavaScript string and logged. Unlike
            ' initializeData, the dialog stays open.
            RunScript("ShowError('Warning','" & System.Web.HttpUtility.JavaScriptStringEncode(ex.Message) & "');")
            Dim objGenFunction As GenFunction = New GenFunction
            objGenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                        & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub


    ''' <summary>
    ''' Saves the separation. A component still typed in the footer is first committed through the
    ''' AddRow path, then header data is validated, and a header DTO with one detail DTO per grid
    ''' row is sent to InsertBloodComponentsSeperated. The button is disabled client-side while
    ''' saving and re-enabled in Finally.
    ''' </summary>
    Protected Sub btnRegistration_ServerClick(sender As Object, e As EventArgs) Handles btnRegistration.ServerClick
        Try
            Dim objBloodBankBLL As BloodBankBLL
            Dim success As Boolean
            Dim SelectInfection As Integer
            Dim imgpostback As System.Web.UI.WebControls.ImageButton
            Dim cmdEventArgs As System.Web.UI.WebControls.CommandEventArgs
            Dim repeaterevents As System.Web.UI.WebControls.RepeaterCommandEventArgs

            ' A non-blank footer name means an unsaved entry. The footer's imgAdd command is
            ' replayed by building RepeaterCommandEventArgs and calling the ItemCommand handler
            ' directly. If that add fails validation, ViewState Added is not "Y" and the save
            ' stops, so the add warning is what the user sees.
            If CType(rptItemSelection.Controls(rptItemSelection.Controls.Count - 1).Controls(0).FindControl("txtComponentName"), WebControls.TextBox).Text <> "" Then
                imgpostback = rptItemSelection.Controls(rptItemSelection.Controls.Count - 1).Controls(0).FindControl("imgAdd")
                cmdEventArgs = New System.Web.UI.WebControls.CommandEventArgs(imgpostback.CommandName, imgpostback.CommandArgument)
                repeaterevents = New System.Web.UI.WebControls.RepeaterCommandEventArgs(rptItemSelection.Controls(rptItemSelection.Controls.Count - 1), imgpostback, cmdEventArgs)
                rptItemSelection_ItemCommand(imgpostback, repeaterevents)
                If Me.ViewState("Added") <> "Y" Then Exit Sub
            End If

            ' validateMandatoryData returns True when the data is rejected; it has already shown
            ' the warning. In edit mode the header fields are disabled again before exiting.
            If validateMandatoryData() = True Then
                If Session("statusBaseControl").ToString = "disabled" Then
                    RunScript("$('#txtProcessedDate').attr('disabled', 'disabled');", True)
                    RunScript("$('#txtProcessedBy').attr('disabled', 'disabled');", True)
                    RunScript("$('#divDictionary').hide();", True)
                End If
                Exit Sub
            End If

            SelectInfection = 0
            For i As Integer = 0 To ChkInfections.Items.Count - 1
                If ChkInfections.Items(i).Selected Then SelectInfection += 1
            Next
            success = False

            objBloodBankBLL = New BloodBankBLL

            ' Components are saved only when no infection is ticked. With any infection selected
            ' nothing is saved in this method, success stays False and the generic failure message
            ' below is shown.
            If SelectInfection <= 0 Then

                Dim BloodComponentSeperationObj As New BloodBankComponentSeperationHEADERDto
                Dim BloodComponentSeperationDetailsObjList As New List(Of BloodBankComponentSeperationDETAILDto)
                Dim GF As New GenFunction
                Dim dtProcessedDate As Date = Nothing

                If txtProcessedDate.Value <> "" Then
                    If Not GF.ConvertToDate(txtProcessedDate.Value, dtProcessedDate, "dd/MM/yyyy") = True Then
                        Throw New Exception("Invalid Process Date")
                    End If
                End If

                ' ProcessCode and HeaderCode are left Nothing. A blank processed date leaves
                ' Nothing as well, though validateMandatoryData has already rejected that case.
                BloodComponentSeperationObj.ProcessCode = Nothing
                BloodComponentSeperationObj.ProcessDate = dtProcessedDate
                BloodComponentSeperationObj.ProcessBy = hidBleededBy.Value.Trim
                BloodComponentSeperationObj.UserCode = Session("UserCode")

                With rptItemSelection
                    For j As Integer = 0 To rptItemSelection.Items.Count - 1
                        Dim BloodComponentSeperationDetailsObj As New BloodBankComponentSeperationDETAILDto
                        BloodComponentSeperationDetailsObj.HeaderCode = Nothing
                        ' SortOrder follows the grid order starting at 1. The type code is sent
                        ' only for RBC rows and is Nothing for every other component.
                        BloodComponentSeperationDetailsObj.SortOrder = j + 1
                        BloodComponentSeperationDetailsObj.Component = CType(.Items(j).FindControl("hidComponentCode"), HtmlControls.HtmlInputHidden).Value
                        If CType(.Items(j).FindControl("hidComponentName"), HtmlControls.HtmlInputHidden).Value.Trim.ToUpper = "RBC" Then
                            BloodComponentSeperationDetailsObj.Type = CType(.Items(j).FindControl("hidTypeCode"), HtmlControls.HtmlInputHidden).Value
                        Else
                            BloodComponentSeperationDetailsObj.Type = Nothing
                        End If
                        ' The unformatted bag number goes to BagNo and the displayed, formatted
                        ' one to FinalBagNo.
                        BloodComponentSeperationDetailsObj.BagNo = CType(.Items(j).FindControl("hidUnformattedBagNo"), HtmlControls.HtmlInputHidden).Value
                        BloodComponentSeperationDetailsObj.FinalBagNo = CType(.Items(j).FindControl("hidBagNo"), HtmlControls.HtmlInputHidden).Value
                        BloodComponentSeperationDetailsObj.BloodVolume = Val(CType(.Items(j).FindControl("hidComponentBloodVolume"), HtmlControls.HtmlInputHidden).Value)
                        BloodComponentSeperationDetailsObj.BloodPer = Val(CType(.Items(j).FindControl("HidBloodPer"), HtmlControls.HtmlInputHidden).Value)
                        ' dtProcessedDate is reused per row and reset first. A row with an empty
                        ' expiry therefore sends Nothing instead of the previous row's date, while
                        ' an unparseable expiry aborts the whole save.
                        dtProcessedDate = Nothing
                        If CType(.Items(j).FindControl("hidExpiryDate"), HtmlControls.HtmlInputHidden).Value.Trim <> "" Then
                            If Not GF.ConvertToDate(CType(.Items(j).FindControl("hidExpiryDate"), HtmlControls.HtmlInputHidden).Value.Trim, dtProcessedDate, "dd/MM/yyyy") = True Then
                                Throw New Exception("Invalid Componet Expiry Date")
                            End If
                        End If
                        BloodComponentSeperationDetailsObj.ExpiryDate = dtProcessedDate

                        BloodComponentSeperationDetailsObj.ExpiryPeriodDays = CType(.Items(j).FindControl("hidExpiryPeriodDays"), HtmlControls.HtmlInputHidden).Value
                        BloodComponentSeperationDetailsObj.Remarks = CType(.Items(j).FindControl("hidRemarks"), HtmlControls.HtmlInputHidden).Value
                        BloodComponentSeperationDetailsObj.Rack = CType(.Items(j).FindControl("hidRackCode"), HtmlControls.HtmlInputHidden).Value
                        BloodComponentSeperationDetailsObj.SegmentNo = CType(.Items(j).FindControl("hidSegmentNo"), HtmlControls.HtmlInputHidden).Value
                        BloodComponentSeperationDetailsObj.BloodGroup = Trim(hidWholeBloodGroup.Value)
                        ' The bleed date is converted for each row from the header field. Its
                        ' return value is not checked here, unlike the process and expiry dates.
                        GF.ConvertToDate(txtBleededDate.Value.Trim(), BloodComponentSeperationDetailsObj.BleededDate, "dd/MM/yyyy")
                        BloodComponentSeperationDetailsObjList.Add(BloodComponentSeperationDetailsObj)
                    Next
                End With

                BloodComponentSeperationObj.ComponentList = BloodComponentSeperationDetailsObjList

                If rptItemSelection.Items.Count > 0 Then

                    ' The button is disabled client-side before the call so the save is not
                    ' submitted twice; the Finally block re-enables it.
                    RunScript("$('#btnRegistration').attr('disabled', 'disabled');", False)

                    Dim BloodvolumeAddedOrNotVerification As Boolean = False

                    Dim strWholeBloodBagNo = Trim(hidWholeBloodBagNo.Value)

                    ' The separation-finished checkbox sets the verification flag passed to the
                    ' save.
                    If chkSeperationFinished.Checked Then
                        BloodvolumeAddedOrNotVerification = True
                    End If

                    ' The only difference between the two calls is the edit value: hidEditval when
                    ' present, otherwise an empty string.
                    If hidEditval.Value.Trim.Length > 0 Then
                        success = objBloodBankBLL.InsertBloodComponentsSeperated(BloodComponentSeperationObj, hidEditval.Value.Trim, "NS", True, Trim(hidStockID.Value), strWholeBloodBagNo, BloodvolumeAddedOrNotVerification, Trim(Session("HoCode")))
                    Else
                        success = objBloodBankBLL.InsertBloodComponentsSeperated(BloodComponentSeperationObj, "", "NS", True, Trim(hidStockID.Value), strWholeBloodBagNo, BloodvolumeAddedOrNotVerification, Trim(Session("HoCode")))
                    End If

                Else
                    RunScript("ShowError('Warning','No components added to save.');")
                    success = False
                End If

            End If

            ' On success the dialog closes through the close button once the DOM is ready. Every
            ' failure keeps the dialog open with the button re-enabled.
            If success Then
                RunScript("ShowSuccess();")
                RunScript("$('#btnRegClose').click();", True)
            Else
                RunScript("ShowError('Warning','Sorry, Unable to save...Something went wrong ');")
                RunScript("$('#btnRegistration').removeAttr('disabled');", False)
            End If
        Catch ex As Exception
            RunScript("ShowError('Error','" & System.Web.HttpUtility.JavaScriptStringEncode(ex.Message) & "');")
            Dim objGenFunction As GenFunction = New GenFunction
            objGenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                    & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        Finally
            RunScript("$('#btnRegistration').removeAttr('disabled');", False)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True at the first rule that fails, after showing its warning: processed-by blank,
    ''' processed date blank, whole blood expiry unparseable or before today. When no infection is
    ''' ticked, an empty component grid is also rejected. Exceptions are logged and False is
    ''' returned.
    ''' </summary>
    Function validateMandatoryData() As Boolean
        Try
            Dim inboundReject As Boolean = False
            Dim SelectInfection As Integer = 0

            For i As Integer = 0 To ChkInfections.Items.Count - 1
                If ChkInfections.Items(i).Selected Then SelectInfection += 1
            Next

            If txtProcessedBy.Value = "" Then
                RunScript("ShowError('Warning','Processed by cannot be blank');")
                txtProcessedBy.Focus()
                inboundReject = True
                ' With an infection ticked, a rejection also hides the component selection and
                ' shows the rejection label. This same pair of scripts follows each rejection
                ' below.
                If SelectInfection > 0 Then
                    RunScript("$('#divItemSelection').hide();", True)
                    RunScript("$('#LBLrejection').css('visibility', 'visible');", True)
                End If
                Return inboundReject
            End If
            If txtProcessedDate.Value = "" Then
                RunScript("ShowError('Warning','Processed date cannot be blank');")
                txtProcessedDate.Focus()
                inboundReject = True
                If SelectInfection > 0 Then
                    RunScript("$('#divItemSelection').hide();", True)
                    RunScript("$('#LBLrejection').css('visibility', 'visible');", True)
                End If
                Return inboundReject
            End If

            If txtExpiryDate.Value <> "" Then
                Dim GF As New GenFunction
                Dim dtWholeBloodExpityDate As Date = Nothing
                If Not GF.ConvertToDate(txtExpiryDate.Value.Trim(), dtWholeBloodExpityDate, "dd/MM/yyyy") Then
                    RunScript("ShowError('Warning','Invalid whole blood expiry date');")
                    inboundReject = True
                    If SelectInfection > 0 Then
                        RunScript("$('#divItemSelection').hide();", True)
                        RunScript("$('#LBLrejection').css('visibility', 'visible');", True)
                    End If
                    Return inboundReject
                End If
                ' Only an expiry strictly before today rejects, which matches the first-load check
                ' in Page_Load.
                If dtWholeBloodExpityDate < Now.Date Then
                    RunScript("ShowError('Warning','Whole blood bag expired, Cannot be proceed');")
                    txtProcessedDate.Focus()
                    inboundReject = True
                    If SelectInfection > 0 Then
                        RunScript("$('#divItemSelection').hide();", True)
                        RunScript("$('#LBLrejection').css('visibility', 'visible');", True)
                    End If
                    Return inboundReject
                End If
            End If

            ' An empty grid is allowed when an infection is ticked, since that case records no
            ' components.
            If rptItemSelection.Items.Count <= 0 Then
                If SelectInfection <= 0 Then
                    RunScript("ShowError('Warning','Cannot be proceed since Components not included');")
                    inboundReject = True
                    Return inboundReject
                End If
            End If

            Return inboundReject
        Catch ex As Exception
            Dim objGenFunction As GenFunction = New GenFunction
            objGenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                        & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Re-runs the full first-load setup. This rebinds the repeater from the query string data,
    ''' empties the grid for a new separation and resets the infection checkboxes.
    ''' </summary>
    Protected Sub btnRegClear_ServerClick(sender As Object, e As EventArgs) Handles btnRegClear.ServerClick
        initializeData()
    End Sub

    ''' <summary>
    ''' Binds the infection checklist sorted by BIC_Name, showing the name and using BIC_Code as the
    ''' value. The existing items are cleared first so repeated calls do not duplicate them.
    ''' </summary>
    Sub loadBloodInfections()
        Dim objBloodbankBLL = New BloodBankBLL
        Dim dtBloodInfections = New DataTable
        Dim dvBloodInfections = New DataView
        dtBloodInfections = objBloodbankBLL.GetBloodInfections
        dvBloodInfections = dtBloodInfections.DefaultView
        dvBloodInfections.Sort = "BIC_Name asc"
        ChkInfections.Items.Clear()
        ChkInfections.DataSource = dvBloodInfections
        ChkInfections.DataTextField = "BIC_Name"
        ChkInfections.DataValueField = "BIC_Code"
        ChkInfections.DataBind()
    End Sub

    ''' <summary>
    ''' Reads the default bag number generation mode, stores it upper-cased in hdnBagGenType and
    ''' sets the component bag-number inputs to match. AUTO disables typing and limits keys to
    ''' digits, while TYPE1 and TYPE2 enable free entry. An empty result clears hdnBagGenType and
    ''' emits no script.
    ''' </summary>
    Sub BloodBagValidation()

        Dim MyBLL = New BloodBankBLL
        Dim objresult As Object = MyBLL.DefaultBagGenType()

        If Len(objresult.ToString.Trim) > 0 Then
            hdnBagGenType.Value = UCase(objresult.ToString.Trim)

            If objresult.ToString.Trim = "AUTO" Then
                ' Attribute-contains selectors are used because the repeater prefixes control ids,
                ' so the label and input are found by id fragment in every repeater item.
                RunScript("$('span[id*=LBLbagno]').text(' (Automatic)');", True)
                RunScript("$('input[id*=txtComponentBagNo]').attr('disabled','disabled');", True)
                RunScript("$('input[id*=txtComponentBagNo]').attr('onkeypress','return NumbersOnly(event);');", True)
            ElseIf objresult.ToString.Trim = "TYPE1" Then
                RunScript("$('span[id*=LBLbagno]').text(' (TYPE 1)');", True)
                RunScript("$('input[id*=txtComponentBagNo]').removeAttr('disabled');", True)
                RunScript("$('input[id*=txtComponentBagNo]').removeAttr('onkeypress');", True)
            ElseIf objresult.ToString.Trim = "TYPE2" Then
                RunScript("$('span[id*=LBLbagno]').text(' (TYPE 2)');", True)
                RunScript("$('input[id*=txtComponentBagNo]').removeAttr('disabled');", True)
                RunScript("$('input[id*=txtComponentBagNo]').removeAttr('onkeypress');", True)
            End If
        Else
            hdnBagGenType.Value = ""
        End If
    End Sub
End Class
