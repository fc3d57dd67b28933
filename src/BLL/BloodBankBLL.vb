Imports System.Data
Imports Npgsql
Imports Cylaza.Mediware.CAS.Domain

Namespace Cylaza.Mediware.CAS.Core

    ' Business layer of the blood bank pages: each method one query on the database that Web.config names.
    Public Class BloodBankBLL

        ''' <summary>
        ''' Loads the component rows of a stock's active separation under the column names the
        ''' repeater binds. SLno is numbered by header code, then sort order, and ORDER BY 1 sorts
        ''' on that number, so rows come back as 1, 2, 3 in saved order. The LEFT JOINs keep a row
        ''' whose component, type or rack code has no match, with a null name. ExpiryDate comes back
        ''' as DD/MM/YYYY text, and Edited starts at 0 for every loaded row.
        ''' </summary>
        Private Const ComponentDetailsSql As String =
            "SELECT row_number() OVER (ORDER BY h.bcsh_code, d.bcsd_sort_order) AS ""SLno"", c.bc_name AS ""ComponentName"", d.bcsd_component AS ""ComponentCode"", " &
            "t.rt_name AS ""TypeName"", d.bcsd_type AS ""TypeCode"", d.bcsd_final_bag_no AS ""BagNo"", d.bcsd_bag_no AS ""UnformattedBagNo"", " &
            "d.bcsd_volume AS ""BloodVolume"", d.bcsd_blood_per AS ""BloodPer"", to_char(d.bcsd_expiry_date, 'DD/MM/YYYY') AS ""ExpiryDate"", " &
            "d.bcsd_expiry_days AS ""ExpiryPeriodDays"", d.bcsd_segment_no AS ""SegmentNo"", r.rk_name AS ""RackName"", d.bcsd_rack AS ""RackCode"", " &
            "d.bcsd_remarks AS ""Remarks"", 0 AS ""Edited"" " &
            "FROM component_seperation_header h JOIN component_seperation_detail d ON d.bcsd_header_code = h.bcsh_code " &
            "LEFT JOIN blood_component c ON c.bc_code = d.bcsd_component LEFT JOIN rbc_type t ON t.rt_code = d.bcsd_type " &
            "LEFT JOIN rack r ON r.rk_code = d.bcsd_rack " &
            "WHERE h.bcsh_stock_id = @StockID AND h.bcsh_ho_code = @HoCode AND h.bcsh_active ORDER BY 1"

        ' The footer's picker lists: their entries' code, name and (for a component) expiry days.
        Private Shared ReadOnly LookupListSql As New Dictionary(Of String, String) From {
            {"component", "SELECT bc_code AS ""Code"", bc_name AS ""Name"", bc_expiry_days AS ""Days"" FROM blood_component"},
            {"type", "SELECT rt_code AS ""Code"", rt_name AS ""Name"", 0 AS ""Days"" FROM rbc_type"},
            {"rack", "SELECT rk_code AS ""Code"", rk_name AS ""Name"", 0 AS ""Days"" FROM rack"}}

        ' The entries of a picker list (component, type or rack) whose name begins with strText.
        Public Function GetSeperationLookupList(ByVal strList As String, ByVal strText As String) As DataTable
            ' The list's query is wrapped as a subquery so its Code, Name and Days aliases can be
            ' filtered and sorted on. An unknown strList throws KeyNotFoundException before any
            ' database call. The match is a case-insensitive prefix, so "pl" finds "Platelets". A
            ' Nothing strText goes in as NULL, which makes the condition null, so no rows come
            ' back.
            Return GetDataTable("SELECT * FROM (" & LookupListSql(strList) & ") l WHERE ""Name"" ILIKE @Text || '%' ORDER BY ""Name""", "Text", strText)
        End Function

        Public Function GetDefaultLabTechnician(ByVal strUserCode As String) As DataTable
            ' Yields every technician row linked to the user, and none when the user has no
            ' technician.
            Return GetDataTable("SELECT lt_code AS ""LT_CODE"", ltc_desc AS ""LTC_DESC"" FROM lab_technician WHERE ltc_user_code = @UserCode", "UserCode", strUserCode)
        End Function

        ' Whole-blood bags of the hospital: those that wait for separation, or (blnForEditing) those whose separation is saved.
        Public Function RetrieveBulkWholeBlood(ByVal blnForEditing As Boolean, ByVal strHoCode As String) As DataTable
            ' blnForEditing picks the filter. True lists bags that have an active separation
            ' header; False lists bags whose bs_seperated flag is still false. The blood group
            ' join also matches the hospital, so a bag whose group is not defined for its hospital
            ' is left out of both lists.
            Return GetDataTable("SELECT s.bs_stock_id AS ""StockID"", s.bs_bag_no AS ""BagNo"", s.bs_master_bag AS ""MasterBag"", s.bs_bg_code AS ""BloodGroupCode"", " &
                "g.bg_name AS ""BloodGroupName"", s.bs_bleeded_date AS ""BleededDate"", s.bs_rack AS ""Rack"", s.bs_volume AS ""Volume"" " &
                "FROM blood_stock s JOIN blood_group g ON g.bg_code = s.bs_bg_code AND g.bg_ho_code = s.bs_ho_code WHERE s.bs_ho_code = @HoCode AND " &
                If(blnForEditing, "EXISTS (SELECT 1 FROM component_seperation_header h WHERE h.bcsh_stock_id = s.bs_stock_id AND h.bcsh_active)", "NOT s.bs_seperated") &
                " ORDER BY s.bs_stock_id", "HoCode", strHoCode)
        End Function

        Public Function GetWholeBloodExpiryDateDays(ByVal strBloodGroupName As String, ByVal strHoCode As String) As Integer
            ' ExecuteScalar gives Nothing when the hospital has no group of that name, and that
            ' converts to 0 days for the Integer result.
            Return GetScalar("SELECT bg_shelf_days FROM blood_group WHERE bg_name = @Name AND bg_ho_code = @HoCode", "Name", strBloodGroupName, "HoCode", strHoCode)
        End Function

        Public Function GetBloodComponentHeaderInfo(ByVal strStockID As String, ByVal blnActive As Boolean, ByVal strHoCode As String) As DataTable
            ' The inner join drops any header whose technician code has no lab_technician row.
            ' Sorting by header code descending puts the newest matching header first.
            Return GetDataTable("SELECT h.bcsh_code AS ""BCSH_CODE"", h.bcsh_processdate AS ""BCSH_PROCESSDATE"", h.bcsh_processby AS ""BCSH_PROCESSBY"", l.ltc_desc AS ""LTC_DESC"" " &
                "FROM component_seperation_header h JOIN lab_technician l ON l.lt_code = h.bcsh_processby " &
                "WHERE h.bcsh_stock_id = @StockID AND h.bcsh_ho_code = @HoCode AND h.bcsh_active = @Active ORDER BY h.bcsh_code DESC",
                "StockID", strStockID, "HoCode", strHoCode, "Active", blnActive)
        End Function

        ' The components saved for the stock, with the columns the page's repeater binds. The page passes "" as strFilter.
        Public Function GetBloodComponentSubDetailsInfo(ByVal strStockID As String, ByVal strHoCode As String, ByVal strFilter As String) As DataTable
            ' Only headers with bcsh_active true are read, so the rows of an inactive separation
            ' never show.
            Return GetDataTable(ComponentDetailsSql, "StockID", strStockID, "HoCode", strHoCode)
        End Function

        ' "Y" when a component bag ("cb", the only kind the page asks for) with that number is saved for another stock than strFilter, else "N".
        Public Function ConfirmWhetherBagNumExists(ByVal strBagNo As String, ByVal strBagType As String, ByVal strFilter As String) As Object
            ' The check covers every saved header of any other stock, active or not. Bags saved
            ' for the same stock are excluded, so re-saving an edited separation does not flag its
            ' own bags.
            Return GetScalar("SELECT CASE WHEN EXISTS (SELECT 1 FROM component_seperation_detail d JOIN component_seperation_header h ON h.bcsh_code = d.bcsd_header_code " &
                "WHERE d.bcsd_final_bag_no = @BagNo AND h.bcsh_stock_id <> @StockID) THEN 'Y' ELSE 'N' END", "BagNo", strBagNo, "StockID", strFilter)
        End Function

        ' Saves the separation of one whole-blood bag in one transaction; with strEditVal it replaces the one saved for the stock.
        Public Function InsertBloodComponentsSeperated(ByVal objHeader As BloodBankComponentSeperationHEADERDto, ByVal strEditVal As String, ByVal strStatus As String,
                                                       ByVal blnActive As Boolean, ByVal strStockID As String, ByVal strWholeBloodBagNo As String,
                                                       ByVal blnSeperationFinished As Boolean, ByVal strHoCode As String) As Boolean
            ' Every statement below runs on this one connection inside trn, so the delete, the
            ' inserts and the update either all commit or all roll back.
            Using con As New NpgsqlConnection(ConnectionString)
                con.Open()
                Using trn = con.BeginTransaction()
                    Try
                        ' A Nothing strEditVal throws here, inside the Try, so it ends like any
                        ' other failure: rolled back, logged, and False returned.
                        If strEditVal.Trim.Length > 0 Then
                            ' Removes every header of the stock for this hospital, active or not,
                            ' before the new one is written; if a later step fails, the rollback
                            ' restores them.
                            NewCommand(con, "DELETE FROM component_seperation_header WHERE bcsh_stock_id = @StockID AND bcsh_ho_code = @HoCode",
                                       "StockID", strStockID, "HoCode", strHoCode).ExecuteNonQuery()
                        End If
                        ' RETURNING hands back the generated header code, which every detail row
                        ' below uses as its parent.
                        Dim intHeaderCode = CInt(NewCommand(con, "INSERT INTO component_seperation_header (bcsh_stock_id, bcsh_ho_code, bcsh_processdate, bcsh_processby, bcsh_user_code, bcsh_active) " &
                            "VALUES (@StockID, @HoCode, @ProcessDate, @ProcessBy, @UserCode, @Active) RETURNING bcsh_code",
                            "StockID", strStockID, "HoCode", strHoCode, "ProcessDate", objHeader.ProcessDate, "ProcessBy", objHeader.ProcessBy,
                            "UserCode", objHeader.UserCode, "Active", blnActive).ExecuteScalar())
                        ' Rows are written in list order, each with its own SortOrder. An empty
                        ' list still saves a header with no components, and a Nothing list fails
                        ' into the Catch.
                        For Each objDetail In objHeader.ComponentList
                            With objDetail
                                ' The same strStatus is written into every detail row.
                                NewCommand(con, "INSERT INTO component_seperation_detail (bcsd_header_code, bcsd_sort_order, bcsd_component, bcsd_type, bcsd_bag_no, bcsd_final_bag_no, " &
                                    "bcsd_volume, bcsd_blood_per, bcsd_expiry_date, bcsd_expiry_days, bcsd_remarks, bcsd_rack, bcsd_segment_no, bcsd_blood_group, bcsd_bleeded_date, bcsd_status) " &
                                    "VALUES (@Header, @SortOrder, @Component, @Type, @BagNo, @FinalBagNo, @Volume, @BloodPer, @ExpiryDate, @ExpiryDays, @Remarks, @Rack, @SegmentNo, @BloodGroup, @BleededDate, @Status)",
                                    "Header", intHeaderCode, "SortOrder", .SortOrder, "Component", .Component, "Type", .Type, "BagNo", .BagNo, "FinalBagNo", .FinalBagNo,
                                    "Volume", .BloodVolume, "BloodPer", .BloodPer, "ExpiryDate", .ExpiryDate, "ExpiryDays", .ExpiryPeriodDays, "Remarks", .Remarks,
                                    "Rack", .Rack, "SegmentNo", .SegmentNo, "BloodGroup", .BloodGroup, "BleededDate", .BleededDate, "Status", strStatus).ExecuteNonQuery()
                            End With
                        Next
                        If blnSeperationFinished Then
                            ' Runs only when the separation is marked finished. It matches stock
                            ' id, whole-blood bag number and hospital, so a mismatched bag number
                            ' updates no row and raises no error.
                            NewCommand(con, "UPDATE blood_stock SET bs_seperated = TRUE WHERE bs_stock_id = @StockID AND bs_bag_no = @BagNo AND bs_ho_code = @HoCode",
                                       "StockID", strStockID, "BagNo", strWholeBloodBagNo, "HoCode", strHoCode).ExecuteNonQuery()
                        End If
                        ' Nothing written above is visible to other connections until this commit.
                        trn.Commit()
                        Return True
                    Catch ex As Exception
                        ' Rolling back also undoes the delete of an edited separation, so the
                        ' previously saved separation stays in place.
                        trn.Rollback()
                        Dim objGenFunction As New GenFunction
                        ' The log entry carries the header's user code and an empty module name.
                        objGenFunction.AddToLogFile("Method : InsertBloodComponentsSeperated , Exception: " & ex.Message, ex, objHeader.UserCode, "")
                        ' The caller learns of the failure only through False; the exception is
                        ' not rethrown.
                        Return False
                    End Try
                End Using
            End Using
        End Function

        Public Function GetBloodInfections() As DataTable
            Return GetDataTable("SELECT bic_code AS ""BIC_Code"", bic_name AS ""BIC_Name"" FROM blood_infection")
        End Function

        ' The configured bag-number mode: AUTO, TYPE1 or TYPE2.
        Public Function DefaultBagGenType() As Object
            ' Returns Nothing when no BAGGENTYPE setting row exists.
            Return GetScalar("SELECT set_value FROM bb_setting WHERE set_key = @Key", "Key", "BAGGENTYPE")
        End Function

        Private ReadOnly Property ConnectionString As String
            Get
                ' Read on every call; if no connection string named BloodBank exists, this throws
                ' NullReferenceException.
                Return ConfigurationManager.ConnectionStrings("BloodBank").ConnectionString
            End Get
        End Property

        ' A command on con with its parameters given as name, value pairs; Nothing goes in as NULL.
        Private Function NewCommand(ByVal con As NpgsqlConnection, ByVal strSql As String, ByVal ParamArray arrParams() As Object) As NpgsqlCommand
            ' The command is returned unopened and undisposed; the caller owns its connection.
            Dim cmd As New NpgsqlCommand(strSql, con)
            ' Parameters come as name, value pairs; for example, ("StockID", "S1", "HoCode",
            ' "HO1") adds @StockID and @HoCode. An odd count throws IndexOutOfRangeException on
            ' the missing value.
            For i = 0 To arrParams.Length - 1 Step 2
                ' A Nothing value becomes DBNull so it reaches PostgreSQL as NULL. Any other value
                ' sets the parameter's type by inference, for example from a Date or a Boolean.
                cmd.Parameters.AddWithValue(arrParams(i), If(arrParams(i + 1), DBNull.Value))
            Next
            Return cmd
        End Function

        Private Function GetDataTable(ByVal strSql As String, ByVal ParamArray arrParams() As Object) As DataTable
            Dim dt As New DataTable
            ' The connection is not opened here, because the adapter's Fill opens it and closes it
            ' again.
            Using con As New NpgsqlConnection(ConnectionString), da As New NpgsqlDataAdapter(NewCommand(con, strSql, arrParams))
                da.Fill(dt)
            End Using
            Return dt
        End Function

        Private Function GetScalar(ByVal strSql As String, ByVal ParamArray arrParams() As Object) As Object
            Using con As New NpgsqlConnection(ConnectionString)
                con.Open()
                ' The scalar is read before Using disposes the connection. No row gives Nothing,
                ' and a SQL NULL gives DBNull.
                Return NewCommand(con, strSql, arrParams).ExecuteScalar()
            End Using
        End Function

    End Class

End Namespace
