<%@ Page Language="VB" AutoEventWireup="false" Inherits="BloodBank_EnterWholeBloodBagSeperation" CodeBehind="EnterWholeBloodBagSeperation.aspx.vb" %>

<!DOCTYPE html PUBLIC "-//W3C//DTD XHTML 1.0 Transitional//EN" "http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd">
<html xmlns="http://www.w3.org/1999/xhtml">
<head runat="server">
    <title>Blood Bank :: Bleeding Details Entry Form</title>
    <link rel="shortcut icon" href="../Img/favicon.ico" />
    <link href="../css/EMRStyle.css" rel="stylesheet" type="text/css" />
    <link href="../css/StatusMenuCss/StatusMenu.css" rel="stylesheet" type="text/css" />
    <link href="../CSS/EMRPatientRecord.css" rel="stylesheet" type="text/css" />

    <link href="../jqueryui/css/cupertino/jquery-ui-1.10.0.custom.css" rel="stylesheet" />
    <script src="../scripts/jquery-latest.min.js" type="text/javascript"></script>
    <script src="../scripts/jquery-ui-latest.js" type="text/javascript"></script>
    <script src="../scripts/jquery-ui-1.10.0.custom.min.js" type="text/javascript"></script>
    <script src="../scripts/EnterWholeBloodBagSeperation.js" type="text/javascript"></script>

    <script type="text/javascript">
        function OkClientClick() {
            $("#<%=btnUpdateExpiryDate.ClientID %>").click(function () {
                if ($(this).val() == "Close") {
                    window.close();
                    return false;
                }
            });

            if (document.getElementById("<%=HttpUtility.JavaScriptStringEncode(Request("EditVal"))%>") != null) {
                document.getElementById("btnUpdateExpiryDate").value = "Close"
                document.getElementById("btnUpdateExpiryDate").style.visibility = "visible"
            }
        }
    </script>

</head>
<body onload="OkClientClick();">
    <div id="divPatientTitle" runat="server" class="TitleDisplay">
        Component Wise Blood Bag - Entry Form
    </div>
    <form id="form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server">
    </asp:ScriptManager>
    <div id="UserMessageDiv" style="background-color: #fbf7f7; margin-top: 1%; vertical-align: middle; height: 5%; box-sizing: border-box; font-family: verdana; letter-spacing: 1px;
        display: none; text-align: center; width: 75%; margin-left: 10%; border: 2px ridge #D5D3D4;
        -moz-border-radius: 4px;">
        <div id="divMsg" class="breadcrumb" style="text-align: center;">
        </div>
    </div>
    <asp:UpdatePanel ID="UPDpanel" runat="server">
        <ContentTemplate>
                <input type="hidden" id="hidDonorId" runat="server" />
            <div class="ConatainerDiv" style="height: 100%; width: 100%;">
                <div style="overflow-y: auto; height: 20%;">
                    <div id="divDonorDetails" class="container">
                                <table cellpadding="2" style="width: 100%; background-color: #ffe6b3; box-sizing: border-box;
                                    -moz-border-radius: 4px; margin-bottom: 0.5%; height: 60%;">
                                    <tr>
                                        <td style="width: 10%; text-align: center; font-weight: bold; font-size: small;">
                                            <asp:UpdatePanel ID="UpdPanel2" runat="server">
                                                <ContentTemplate>
                                <div style="visibility: hidden;" id="PhotoDiv">
                                    <img src="../img/camera.gif" id="btnPhotoCapture" class="NewButton" title="Capture Photo" />
                                    <img id="imgPhoto" runat="server" src="../Img/nophoto.png" class="LGShadow LGBorder"
                                        style="padding: 4px; border-color: rgb(168, 168, 168); height: 70px;" />
                                </div>
                            </ContentTemplate>
                                                <Triggers>
                                                    <asp:AsyncPostBackTrigger ControlID="btnCloseImgUpload" EventName="ServerClick" />
                                                </Triggers>
                                            </asp:UpdatePanel>
                                        </td>
                                        <td style="width: 10%; text-align: left">
                                            <input type="text" id="txtStockID" runat="server" disabled="disabled" name="txtStockID" placeholder="Stock ID"
                                                style="width: 90%; color: Navy;" class="NewText Mandatory" autocomplete="off"
                                                maxlength="100" />
                                    <input type="hidden" id="hidStockID" runat="server" />
                                        </td>
                                        <td style="width: 10%; text-align: left">
                                            <input type="text" id="txtBleededDate" runat="server" disabled="disabled" name="txtDonorType"
                                                onkeypress="return NumbersOnly(event);" placeholder="Bleeded Date" style="color: Navy; width: 90%;"
                                                class="NewText Mandatory" autocomplete="off" maxlength="100" />
                                        </td>
                                        <td style="width: 10%; text-align: left">
                                            <input type="text" id="txtWholeBloodBagNo" onkeypress="return NumbersOnly(event);"
                                                runat="server" disabled="disabled" name="txtWholeBloodBagNo" placeholder="Bag No"
                                                style="color: Navy; width: 90%;" class="NewText Mandatory" autocomplete="off"
                                                maxlength="100" />
                                    <input type="hidden" id="hidWholeBloodBagNo" runat="server" />
                                    <input type="hidden" id="hidWholeBloodGroup" runat="server" />
                                        </td>
                                        <td style="width: 10%; text-align: left">
                                            <input type="text" id="txtRack" onkeypress="return NumbersOnly(event);" runat="server"
                                                disabled="disabled" name="txtRack" placeholder="Rack#" style="color: Navy; width: 90%;"
                                                class="NewText Mandatory" autocomplete="off" maxlength="100" />
                                        </td>
                                        <td style="width: 10%; text-align: right">
                                            <input type="text" id="txtBloodVolume" runat="server" disabled="disabled" name="txtBloodVolume"
                                                placeholder="Volume" style="color: Navy; width: 70%; text-align:right" class="NewText Mandatory"
                                                autocomplete="off" maxlength="100" />
                                        </td>
                                        <td style="width: 13%; text-align: left">
                                            <input type="text" id="txtExpiryDate" runat="server" disabled="disabled" name="txtExpiryDate"
                                                placeholder="Expiry Date" style="color: Navy; width: 90%;" class="NewText Mandatory"
                                                autocomplete="off" maxlength="100" />
                                        </td>
                                        <td style="width: 30%;">
                                            <asp:Panel runat="server" ID="PNLBleedingInfo" Wrap="false" Style="text-align: left;">
                                        <table>
                                            <tr>
                                                <td style="width: 60%;">
                                                    <asp:Panel runat="server" ID="PNLdiagnosis" Wrap="false" Style="margin-top: -20px; white-space: normal;"
                                                        GroupingText="Findings">
                                                        <asp:CheckBoxList runat="server" ID="ChkInfections" CssClass="forCheckBoxList forPanelchks"
                                                            RepeatDirection="Horizontal" RepeatLayout="Flow" CellSpacing="15">
                                                        </asp:CheckBoxList>
                                                    </asp:Panel>
                                                    <input type="text" id="txtProcessedDate" runat="server" name="txtBleedingDate" placeholder="Bleeded Date"
                                                        style="color: Navy; width: 13%;" class="NewText Mandatory" autocomplete="off"
                                                        readonly="readonly" onclick="javascript: NewCal('txtProcessedDate', 'ddmmyyyy')"
                                                        onkeypress="return NumbersOnly(event);" />
                                                    <label style="margin-left: 10px;">
                                                        Processed by</label>
                                                    <input type="text" id="txtProcessedBy" runat="server" name="txtProcessedBy" placeholder="Processed by"
                                                        style="color: Navy; width: 32%;" class="NewText Mandatory" autocomplete="off"
                                                        onkeypress="return NumbersOnly(event);" />
                                                    <input type="hidden" id="hidBleededBy" runat="server" style="color: Navy; width: 1%;" />
                                                </td>
                                            </tr>
                                        </table>
                                    </asp:Panel>
                                        </td>
                                    </tr>
                                </table>
                    </div>
                </div>
                <div style="height: 75%; width: 100%; border: 2px ridge #D5D3D4; box-sizing: border-box;">
                    <div style="overflow-y: auto;width: 100%;height:75%;box-sizing:border-box;"
                        id="divRepeater" runat="server">
                            <table style="width: 100%; margin-top: 1%;">
                                <tr>
                                    <td style="width: 100%; text-align: center;">
                                        <asp:Label Style="font-weight: bold; visibility: hidden;" runat="server" ID="LBLrejection"
                                            Text="Infection Found, Save Will Mark Whole Blood Bag As Unuseful" ForeColor="Red"></asp:Label>
                                    </td>
                                </tr>
                            </table>
                            <asp:UpdatePanel ID="updPanel1" runat="server">
                                <ContentTemplate>
                                    <div id="divItemSelection" style="overflow: auto; margin-left: 0%; margin-top: 0px;">
                                        <input type="hidden" id="hdnMode" runat="server" />
                                        <asp:Repeater ID="rptItemSelection" runat="server">
                                        <HeaderTemplate>
                                            <div style="background-color: #12a18b; color: rgb(207, 175, 11); text-align: center;
                                                border-collapse: collapse; font-weight: bold; font-size: small; padding-top: 1%;
                                                height: 20px;">
                                                <table style="width: 100%;">
                                                    <tr style="padding-top: 2%;">
                                                        <td align="left" style="width: 3%;">
                                                        </td>
                                                        <td align="left" style="width: 12%;">
                                                            Component
                                                        </td>
                                                        <td align="left" style="width: 10%;">
                                                            Type
                                                        </td>
                                                        <td align="left" style="width: 10%;">
                                                            Bag #
                                                            <asp:Label Style="background-color: transparent; color: #898A8B;" runat="server"
                                                                ID="LBLbagno" Text=""></asp:Label>
                                                        </td>
                                                        <td align="left" style="width: 10%; padding-right: 10px;" align="right">
                                                            Volume
                                                        </td>
                                                        <td align="left" style="width: 10%; padding-right: 10px;" align="right">
                                                            Blood %
                                                        </td>
                                                        <td align="left" style="width: 10%;">
                                                            Expiry Date
                                                        </td>
                                                        <td align="left" style="width: 10%;">
                                                            Segment #
                                                        </td>
                                                        <td align="left" style="width: 10%;">
                                                            Rack #
                                                        </td>
                                                        <td>
                                                            Remarks
                                                        </td>
                                                        <td style="width: 40px;">
                                                        </td>
                                                    </tr>
                                                </table>
                                            </div>
                                        </HeaderTemplate>
                                        <ItemTemplate>
                                                <tr class="TableData" style="height: 30px;">
                                                    <td align="left" style="width: 3%;">
                                                        <%# Container.DataItem("SLno") %>
                                                        <input type="hidden" id="hidSLno" runat="server" value='<%# Container.DataItem("SLno") %>' />
                                                    </td>
                                                    <td align="left" style="width:12%;">
                                                        <%# Container.DataItem("ComponentName") %>
                                                        <input type="hidden" id="hidComponentName" runat="server" value='<%# Container.DataItem("ComponentName") %>' />
                                                        <input type="hidden" id="hidComponentCode" runat="server" value='<%# Container.DataItem("ComponentCode") %>' />
                                                        <input type="hidden" id="hidEdited" runat="server" value='<%# Container.DataItem("Edited") %>' />
                                                    </td>
                                                    <td align="left" style="width:10%;">
                                                        <%# Container.DataItem("TypeName") %>
                                                        <input type="hidden" id="hidTypeName" runat="server" value='<%# Container.DataItem("TypeName") %>' />
                                                        <input type="hidden" id="hidTypeCode" runat="server" value='<%# Container.DataItem("TypeCode") %>' />
                                                    </td>
                                                    <td align="left" style="width: 10%;">
                                                        <%# Container.DataItem("BagNo") %>
                                                        <input type="hidden" id="hidBagNo" runat="server" value='<%# Container.DataItem("BagNo") %>' />
                                                        <input type="hidden" id="hidUnformattedBagNo" runat="server" value='<%# Container.DataItem("UnformattedBagNo") %>' />
                                                    </td>
                                                    <td style="width: 10%;padding-right: 10px;" align="right">
                                                        <%# Container.DataItem("BloodVolume") %>
                                                        <input type="hidden" id="hidComponentBloodVolume" runat="server" value='<%# Container.DataItem("BloodVolume") %>' />
                                                    </td>
                                                    <td style="width: 10%;padding-right: 10px;" align="right">
                                                        <%# Container.DataItem("BloodPer") %>
                                                        <input type="hidden" id="HidBloodPer" runat="server" value='<%# Container.DataItem("BloodPer") %>' />
                                                    </td>
                                                    <td align="left" style="width: 10%;">
                                                        <asp:Label ID="LBLexpiryDate" runat="server" Text='<%# Container.DataItem("ExpiryDate") %>'></asp:Label>
                                                        <input type="hidden" id="hidExpiryDate" runat="server" value='<%# Container.DataItem("ExpiryDate") %>' />
                                                        <input type="hidden" id="hidExpiryPeriodDays" runat="server" value='<%# Container.DataItem("ExpiryPeriodDays") %>' />
                                                    </td>
                                                    <td align="left" style="width: 10%;">
                                                        <%# Container.DataItem("SegmentNo") %>
                                                        <input type="hidden" id="hidSegmentNo" runat="server" value='<%# Container.DataItem("SegmentNo") %>' />
                                                    </td>
                                                    <td align="left" style="width:10%;">
                                                        <%# Container.DataItem("RackName") %>
                                                        <input type="hidden" id="hidRackName" runat="server" value='<%# Container.DataItem("RackName") %>' />
                                                        <input type="hidden" id="hidRackCode" runat="server" value='<%# Container.DataItem("RackCode") %>' />
                                                    </td>
                                                    <td align="left" style="width: 15%">
                                                        <%# Container.DataItem("Remarks") %>
                                                        <input type="hidden" id="hidRemarks" runat="server" value='<%# Container.DataItem("Remarks") %>' />
                                                    </td>
                                                    <td width="10px" align="center" nowrap>
                                                        <asp:ImageButton runat="server" ID="imgEdit" Style="padding: 0px" CssClass="NewButton"
                                                            ImageUrl="../Img/Edit.png" ToolTip="Edit Row" CommandName="EditRow" CommandArgument='<%# Container.DataItem("Slno") %>' />
                                                    </td>
                                                    <td width="10px" nowrap>
                                                        <asp:ImageButton runat="server" ID="imgDelete" Style="padding: 0px" CssClass="NewButton"
                                                            ImageUrl="../Img/boxclose.png" ToolTip="Delete Row" CommandName="DeleteRow" CommandArgument='<%# Container.DataItem("Slno") %>' />
                                                    </td>
                                                </tr>
                                            </ItemTemplate>
                                        <FooterTemplate>
                                            <div style="border-bottom-style: double; border-top-style: double; border-color: darkgray;
                                                background-color: rgb(251, 231, 231); font-size: small; font-weight: bold; box-sizing: border-box;">
                                                <tr style="background-color: white;">
                                                    <td width="10%" style="text-align: left; padding-left: 5px; font-size: 13px;">
                                                        <asp:TextBox runat="server" class="Mandatory" ID="txtComponentName" HeaderStyle-HorizontalAlign="left"
                                                            autocomplete="off" TabIndex="7" spellcheck="false" placeholder="Component" Style="text-align: left; width: 90%;"
                                                            size="10" onkeypress="return ValidAlphabet(event);"></asp:TextBox>
                                                        <input type="hidden" id="txtComponentNameactiveList" runat="server" />
                                                        <input type="hidden" id="txtComponentNamehideList" runat="server" />
                                                        <input type="hidden" id="hidExpiryDayVal" runat="server" />
                                                    </td>
                                                    <td width="10%" nowrap style="text-align: left">
                                                        <asp:TextBox runat="server" class="Mandatory" ID="txtTypeName" HeaderStyle-HorizontalAlign="left"
                                                            disabled="disabled" autocomplete="off" TabIndex="7" spellcheck="false" placeholder="Type"
                                                            Style="text-align: left; width: 90%;" size="11" onkeypress="return ValidAlphabet(event);"></asp:TextBox>
                                                        <input type="hidden" id="txtTypeNameactiveList" runat="server" />
                                                        <input type="hidden" id="txtTypeNamehideList" runat="server" />
                                                    </td>
                                                    <td nowrap style="text-align: left; width: 10%;">
                                                        <asp:TextBox runat="server" ID="txtComponentBagNo" HeaderStyle-HorizontalAlign="right"
                                                            disabled="disabled" class="two-digit Mandatory" TabIndex="9" placeholder="Bag #"
                                                            Style=" text-align: left;  color: Black; width: 90%;" AutoComplete="Off" size="12"
                                                            MaxLength="20" onkeypress="return NumbersOnly(event);" />
                                                        <input type="hidden" id="txtUnformattedBagNohideList" runat="server" />
                                                    </td>
                                                    <td nowrap style="text-align: right; width: 10%; padding-right: 10px;">
                                                        <asp:TextBox runat="server" ID="txtComponentBloodVolume" HeaderStyle-HorizontalAlign="right"
                                                            class="two-digit Mandatory" TabIndex="10" placeholder="Volume" Style=" text-align: right; width: 90%;"
                                                            AutoComplete="Off" MaxLength="10" size="11" onkeypress="return NumbersOnly(event);" />
                                                    </td>
                                                    <td width="10%" nowrap style="text-align: right; padding-right: 10px;">
                                                        <asp:TextBox runat="server" ID="txtBloodPer" disabled="disabled" HeaderStyle-HorizontalAlign="right"
                                                            class="two-digit Mandatory" TabIndex="11" placeholder="Blood %" Style=" text-align: right;  color: Black; width: 90%;"
                                                            AutoComplete="Off" MaxLength="10" size="5" onkeypress="return NumbersOnly(event);" />
                                                    </td>
                                                    <td nowrap style="text-align: left; width: 10%;">
                                                        <asp:TextBox runat="server" ID="txtComponentExpiryDate" disabled="disabled" onclick="javascript:NewCal('rptItemSelection_txtComponentExpiryDate','ddmmyyyy')"
                                                            HeaderStyle-HorizontalAlign="right" class="two-digit Mandatory" TabIndex="12"
                                                            placeholder="Expiry Date" Style="text-align: left;  color: Black; width: 90%;;"
                                                            AutoComplete="Off" MaxLength="10" size="10" onkeypress="return NumbersOnly(event);" />
                                                    </td>
                                                    <td nowrap style="text-align: left">
                                                        <asp:TextBox runat="server" ID="txtSegmentNo" HeaderStyle-HorizontalAlign="right"
                                                            class="two-digit Mandatory" TabIndex="13" placeholder="Segment#" Style="margin-left: 5px; text-align: left; padding-right: 2px; color: Black; width: 90px;"
                                                            AutoComplete="Off" MaxLength="50" size="12" />
                                                        <input type="hidden" id="hidSegmentNo" runat="server" />
                                                    </td>
                                                    <td nowrap style="text-align: left">
                                                        <asp:TextBox runat="server" ID="txtComponentRack" HeaderStyle-HorizontalAlign="right"
                                                            class="two-digit Mandatory" TabIndex="14" placeholder="Rack#" Style="margin-left: 5px; text-align: left; padding-right: 2px; color: Black; width: 90px;"
                                                            AutoComplete="Off" MaxLength="10" size="12" onkeypress="return NumbersOnly(event);" />
                                                        <input type="hidden" id="hidComponentRack" runat="server" />
                                                    </td>
                                                    <td width="15%" nowrap style="text-align: left">
                                                        <asp:TextBox runat="server" ID="txtComponentRemarks" TabIndex="15" Width="90%" placeholder="Remarks"
                                                            Style="margin-left: 5px; text-align: left; padding-right: 2px; margin-top: 2px;resize:none;"
                                                            AutoComplete="Off" Rows="2" TextMode="MultiLine" MaxLength="150" />
                                                    </td>
                                                    <td width="2%" align="right" nowrap>
                                                        <asp:ImageButton runat="server" ImageUrl="../Img/OK.png" Style="margin-left: 5px; padding: 2px; margin-right: 5px;"
                                                            CommandName="AddRow" TabIndex="10" CssClass="NewButton"
                                                            ID="imgAdd" ToolTip="Add Item" />
                                                    </td>
                                                    <td width="2%" nowrap>
                                                        <input type="hidden" id="hidFootItemSlno" runat="server" />
                                                    </td>
                                                </tr>
                                            </div>
                                        </FooterTemplate>
                                    </asp:Repeater>
                                    </div>
                                </ContentTemplate>
                            </asp:UpdatePanel>
                        </div>
                    <div id="divinfo" style="padding-top: 1%;">
                        <asp:Panel runat="server" ID="PNLinfo" style="color: black;">
                                    <asp:CheckBox runat="server" ID="chkSeperationFinished" Text="&nbsp;Component Seperation Finished" />
                                </asp:Panel>
                    </div>
                    <div style="text-align: center; padding-top: 1%;">
                        <input type="button" id="btnUpdateExpiryDate" runat="server" class="NewButton" value="Close"
                            style="height: 35px; width: 50px; visibility: hidden;" />
                    </div>
                    <input type="hidden" id="hidEditval" runat="server" />
                    <input type="hidden" id="hidTotalBloodUtrilized" runat="server" />
                    <input type="hidden" id="hdnBagGenType" runat="server" />
                    <input type="button" id="btnRegistration" runat="server" value="Save [Alt+S]" accesskey="S"
                        title="Click to save" class="NewButton" style="height: 35px; width: 90px;" />
                    <input type="button" id="btnRegClear" runat="server" accesskey="C" class="NewButton"
                        title="Click to Clear" value="Clear [Alt+C]" style="height: 35px; width: 100px;" />
                    <input type="button" id="btnRegClose" runat="server" accesskey="O" class="NewButton"
                        title="Click to close" value="Close [Alt+O]" style="height: 35px; width: 100px;" />
                  </div>
                </div>
            </ContentTemplate>
    </asp:UpdatePanel>
    </div>
                </div>
    <input type="button" id="btnCloseImgUpload" runat="server" class="NewButton" value="Back"
        style="display: none; right: 3%; position: absolute; margin-top: 6px" />
    <iframe id="divPhotoCapture" style="padding: 0px 0px 0px 0px; display: none;"></iframe>
    </form>
</body>
</html>
