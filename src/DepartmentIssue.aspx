<%@ Page Language="VB" AutoEventWireup="false"
    CodeBehind="DepartmentIssue.aspx.vb" Inherits="Store_DepartmentIssue" %>

<!DOCTYPE html PUBLIC "-//W3C//DTD XHTML 1.0 Transitional//EN" "http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd">
<html xmlns="http://www.w3.org/1999/xhtml">
<head runat="server">
    <title></title>
    <link href="../css/EMRStyle.css" rel="stylesheet" type="text/css" />
    <link href="../css/EMRPatientRecord.css" rel="stylesheet" type="text/css" />
    <link href="../css/NSStyle.css" rel="stylesheet" type="text/css" />
    <link href="../jqueryui/css/cupertino/jquery-ui-1.10.0.custom.css" rel="stylesheet"
        type="text/css" />
    <script language="javascript" src="../Script/jquery-1.4.1.min.js" type="text/javascript"></script>
    
    <script src="../Script/jquery.validate.js" type="text/javascript"></script>
    <script language="javascript" src="../jqueryui/js/jquery-ui-1.10.0.min.js" type="text/javascript"></script>
    <script type="text/javascript">
        var outletCode = '<%= Session("OutletCode") %>';

        function numOnly(e) {
            var key = e.which || e.keyCode;
            return key == 0 || key == 8 || (key >= 48 && key <= 57);
        }
        function ShowError(title, msg) {
            $('#divMessage').html(msg).show().delay(6000).fadeOut('slow');
        }
        function CheckChange(chk) {
            $('#BtnCalculate').click();
        }
        function OnInputPopulate() {
            $('#BtnCalculate').click();
        }
        function ValidateBreakable() {
            footer('txtLoose').prop('disabled', footer('hidbreakable').val() != 'Y');
        }
        // an input of the entry row, the repeater's footer
        function footer(id) {
            return $('input[name$="$txtMedName"]').closest('tr').find('input[name$="$' + id + '"]');
        }
        // autocomplete source from one of the page's lookup methods
        function lookup(method, args) {
            return function (request, response) {
                $.ajax({ type: 'POST', url: 'DepartmentIssue.aspx/' + method, contentType: 'application/json; charset=utf-8',
                    dataType: 'json', data: JSON.stringify($.extend({ term: request.term }, args)),
                    success: function (r) { response($.map(r.d, function (row) { return $.extend({ label: row.Name, value: row.Name }, row); })); },
                    error: function () { response([]); }
                });
            };
        }
        // binds the lookups again after each UpdatePanel postback, which renders the inputs anew
        function pageLoad() {
            $('#TxtOutlet').autocomplete({ minLength: 1, source: lookup('GetOutlets', {}),
                select: function (e, ui) { $('#hidOutletCode').val(ui.item.Code); }
            });
            footer('txtMedName').autocomplete({ minLength: 1, source: lookup('GetMedicines', { outlet: outletCode }),
                select: function (e, ui) {
                    var m = ui.item;
                    footer('hidMedCode').val(m.Code);
                    footer('hidQoh').val(m.Qoh);
                    footer('hidStockable').val(m.Stockable);
                    footer('hidAmount').val(m.Amount);
                    footer('hidbreakable').val(m.Breakable);
                    footer('hidbreakableQty').val(m.BreakableQty);
                    footer('hidBatchRqd').val(m.BatchRqd);
                    footer('TxtQty').focus();
                }
            });
        }
        $(document).on('change', 'input[name$="$TxtQty"]', function () {
            $('#btndummy').click();
        });
        $(document).on('change', 'input[name$="$txtLoose"]', function () {
            $('input[name$="$chksel"]:checked').first().closest('tr').find('input[name$="$TxtBLoose"]').val(this.value);
            $('#BtnCalculate').click();
        });
        $(document).on('click', '#CloseButton', function () {
            window.close();
        });
    </script>
</head>
<body>
    <form id="form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server">
    </asp:ScriptManager>
    <div id="SummaryDiv">
        <asp:UpdateProgress ID="divLoadMessage" runat="server">
            <ProgressTemplate>
                <div class="divNormalMessage">
                    Processing.. Please Wait...</div>
            </ProgressTemplate>
        </asp:UpdateProgress>
        <div id="divMessage" class="divNormalMessage" style="display: none">
        </div>
        <asp:UpdatePanel ID="UpdatePanel1" runat="server">
            <ContentTemplate>
                <div class="TitleDisplay">
                    Department Issue
                    <div id="DivPageNavi">
                        <span class="SubTitleRight"></span>
                    </div>
                </div>
            </ContentTemplate>
        </asp:UpdatePanel>
        <div class="Clear">
        </div>
        <asp:UpdatePanel ID="UpdatePanel2" runat="server">
            <ContentTemplate>
                <input type="hidden" runat="server" id="HidPrevSlno" />
                <input type="hidden" runat="server" id="HidSaved" />
                <input type="hidden" runat="server" id="HidEdited" />
                <input type="hidden" runat="server" id="HidRemoved" />
                <input type="hidden" runat="server" id="hidBatchEdit" />
                <div class="bedshift_popup_lft">
                    <div class="bedshift_popup_txt1">
                        Issue No</div>
                    <div class="bedshift_popup_txt2" style="border: none;">
                        <input type="text" runat="server" id="TxtIssueNo" autocomplete="off" tabindex="3"
                            readonly="readonly" style="width: 93%;" />
                    </div>
                </div>
                <div class="bedshift_popup_rht">
                    <div class="bedshift_popup_txt1">
                        Outlet
                    </div>
                    <div class="bedshift_popup_txt2" style="border: none;">
                        <input type="text" runat="server" id="TxtOutlet" class="Mandatory" autocomplete="off"
                            tabindex="1" style="width: 93%;" />
                        <input type="hidden" runat="server" id="hidOutletCode" />
                    </div>
                    <div class="bedshift_popup_txt1">
                        Amount
                    </div>
                    <div class="bedshift_popup_txt2" style="border: none;">
                        <input type="text" runat="server" id="TxtAmount" autocomplete="off" tabindex="5"
                            readonly="readonly" value="0.000" style="width: 93%; text-align: right; color: Red;" />
                        <input type="hidden" runat="server" id="HidMastAmount" value="" />
                    </div>
                </div>
                <div class="bedshift_popup_rht">
                    <div class="bedshift_popup_txt1">
                        Date</div>
                    <div class="bedshift_popup_txt2" style="border: none;" runat="server" id="div_ReqDate">
                        <input type="text" runat="server" id="txtDate" autocomplete="off" tabindex="4" style="width: 50%;"
                            readonly="readonly" />
                    </div>
                    <div class="bedshift_popup_txt1">
                        Requiste To
                    </div>
                    <div class="bedshift_popup_txt2" style="border: none;">
                        <asp:DropDownList ID="DdlReqTo" runat="server" ApplyStyleSheetSkin="true" TabIndex="2">
                            <asp:ListItem Value="D" Selected="True" Text="Department"></asp:ListItem>
                            <asp:ListItem Value="P" Enabled="false" Text="Patient"></asp:ListItem>
                        </asp:DropDownList>
                    </div>
                </div>
                <div class="Clear">
                </div>
                <div class="bedshift_popup_lft">
                    <input type="hidden" runat="server" id="hdnmode" />
                    <input type="hidden" runat="server" id="hidRemovedMode" />
                    <asp:Repeater ID="RptAddItems" runat="server">
                        <HeaderTemplate>
                            <table width="95%">
                             <tr style="background:#EBEBEB">
                                    <td style="width: 32%; text-align: center;">
                                        Medicine
                                    </td>
                                    <td style="width: 32%; text-align: center;">
                                        Qty
                                    </td>
                                    <td style="width: 32%; text-align: center;">
                                        Loose
                                    </td>
                                    <td style="width: 32%; text-align: center;">
                                        Batch Det.
                                    </td>
                                    <td style="width: 2%;">
                                    </td>
                                    <td style="width: 2%;">
                                    </td>
                                </tr>
                        </HeaderTemplate>
                        <ItemTemplate>
                            <tr>
                                <td style="width: 32%;">
                                    <%# Convert.ToString(Container.DataItem("MedDesc"), System.Globalization.CultureInfo.CurrentCulture)%>
                                    <input type="hidden" runat="server" id="hidMedCode" value='<%# Convert.ToString(Container.DataItem("MedCode"), System.Globalization.CultureInfo.CurrentCulture)%>' />
                                    <input type="hidden" runat="server" id="hidMeddesc" value='<%# Convert.ToString(Container.DataItem("MedDesc"), System.Globalization.CultureInfo.CurrentCulture)%>' />
                                </td>
                                <td style="width: 32%; text-align: right;">
                                    <%# Convert.ToString(Container.DataItem("Qty"), System.Globalization.CultureInfo.CurrentCulture)%>
                                    <input type="hidden" runat="server" id="hdnQty" value='<%# Convert.ToString(Container.DataItem("Qty"), System.Globalization.CultureInfo.CurrentCulture)%>' />
                                </td>
                                <td style="width: 32%; text-align: right;">
                                    <%# Convert.ToString(Container.DataItem("Loose"), System.Globalization.CultureInfo.CurrentCulture)%>
                                    <input type="hidden" runat="server" id="hdnLoose" value='<%# Convert.ToString(Container.DataItem("Loose"), System.Globalization.CultureInfo.CurrentCulture)%>' />
                                    <input type="hidden" runat="server" id="hidslno" value='<%# Convert.ToString(Container.DataItem("Slno"), System.Globalization.CultureInfo.CurrentCulture)%>' />
                                    <input type="hidden" runat="server" id="hdnRemoved" value='<%# Convert.ToString(Container.DataItem("Removed"), System.Globalization.CultureInfo.CurrentCulture)%>' />
                                    <input type="hidden" runat="server" id="hidBreakable" value='<%# Convert.ToString(Container.DataItem("Breakable"), System.Globalization.CultureInfo.CurrentCulture)%>' />
                                    <input type="hidden" runat="server" id="hidBreakableQty" value='<%# Convert.ToString(Container.DataItem("BreakableQty"), System.Globalization.CultureInfo.CurrentCulture)%>' />
                                </td>
                                <td style="width: 2%;">
                                    <asp:ImageButton ID="imgEdit" runat="server" ApplyStyleSheetSkin="true" ImageUrl="../Img/Edit.png"
                                        Style="padding: 2px" CommandName="EditRow" CommandArgument='<%# Convert.ToString(Container.DataItem("Slno"), System.Globalization.CultureInfo.CurrentCulture)%>'
                                        CssClass="NewButton" ToolTip="Edit Item" />
                                </td>
                                <td style="width: 2%;">
                                    <asp:ImageButton ID="ImgDelete" runat="server" ApplyStyleSheetSkin="true" ImageUrl="../Img/Clear.png"
                                        Style="padding: 2px" CommandName="DeleteRow" CommandArgument='<%#Convert.ToString(Container.DataItem("Slno"), System.Globalization.CultureInfo.CurrentCulture)%>'
                                        CssClass="NewButton" ToolTip="Delete Item" />
                                </td>
                            </tr>
                        </ItemTemplate>
                        <FooterTemplate>
                            <tr bgcolor="#f0efef">
                                <td style="width: 32%;">
                                    <input type="text" runat="server" class="input_allocate4 Mandatory" id="txtMedName"
                                        style="width: 100%;" />
                                    <input type="hidden" runat="server" id="hidMedCode" />
                                    <input type="hidden" runat="server" id="hidQoh" />
                                    <input type="hidden" runat="server" id="hidStockable" />
                                    <input type="hidden" runat="server" id="hidAmount" />
                                    <input type="hidden" runat="server" id="hidbreakable" />
                                    <input type="hidden" runat="server" id="hidbreakableQty" />
                                    <input type="hidden" runat="server" id="hidBatchRqd" />
                                </td>
                                <td style="width: 32%; text-align: right;">
                                    <input type="text" runat="server" id="TxtQty" onkeypress="return numOnly(event);"
                                        class="input_allocate4" style="width: 100%; text-align: right;" />
                                </td>
                                <td style="width: 32%;">
                                    <input type="text" runat="server" id="txtLoose" onkeypress="return numOnly(event);"
                                        class="input_allocate4" style="width: 100%; text-align: right;" />
                                    <input type="hidden" runat="server" id="hidFootSlno" />
                                </td>
                                <td style="width: 2%;">
                                    <asp:ImageButton ID="imgAdd" runat="server" ApplyStyleSheetSkin="true" ImageUrl="../Img/OK.png"
                                        Style="padding: 2px" CommandName="AddRow" CssClass="NewButton" ToolTip="Add Item" />
                                </td>
                                <td style="width: 2%;">
                                    <asp:ImageButton ID="ImgClear" runat="server" ApplyStyleSheetSkin="true" ImageUrl="../Img/Clear.png"
                                        Style="padding: 2px" CommandName="ClearRow" CssClass="NewButton" ToolTip="Clear Item" />
                                </td>
                            </tr>
                            </table>
                        </FooterTemplate>
                    </asp:Repeater>
                </div>
                <div class="bedshift_popup_rht">
                    <asp:Repeater ID="RptBatchDet" runat="server">
                        <HeaderTemplate>
                            <table width="95%">
                            <tr style="background: #EBEBEB">
                                <td style="width: 2%;">
                                </td>
                                <td style="width: 14%;">
                                    Batch No
                                </td>
                                <td style="width: 15%;">
                                    Exp Date
                                </td>
                                <td style="width: 12%; text-align: right;">
                                    Qty
                                </td>
                                <td style="width: 14%; text-align: right;">
                                    Loose
                                </td>
                                <td style="width: 14%;">
                                    
                                </td>
                                <td style="width: 14%; text-align: right;">
                                    MRP
                                </td>
                                <td style="width: 14%; text-align: right;">
                                    Amount
                                </td>
                            </tr>
                        </HeaderTemplate>
                        <ItemTemplate>
                            <tr>
                                <td style="width: 2%;">
                                    <input type="checkbox" runat="server" id="chksel" onclick="CheckChange(this);" />
                                </td>
                                <td style="width: 14%;">
                                    <asp:Label ID="LblBBatchCode" runat="server" ApplyStyleSheetSkin="true" Text='<%# Convert.ToString(Container.DataItem("BatchCode"),System.Globalization.CultureInfo.CurrentCulture)%>'></asp:Label>
                                </td>
                                <td style="width: 15%;">
                                    <asp:Label ID="LblBExpiryDate" runat="server" ApplyStyleSheetSkin="true" Text='<%# Convert.ToString(Container.DataItem("BExpDate"),System.Globalization.CultureInfo.CurrentCulture)%>'></asp:Label>
                                </td>
                                <td style="width: 12%; text-align: right;">
                                    <input type="Text" runat="server" id="TxtBQty" style="text-align: right; width: 100%;"
                                        readonly="readonly" value='<%# Convert.ToString(Container.DataItem("BQty"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                                    <input type="hidden" runat="server" id="hidBActQty" value='<%# Convert.ToString(Container.DataItem("BActQty"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                                </td>
                                <td style="width: 14%; text-align: right;">
                                 <input type="Text" runat="server" id="TxtBLoose" style="text-align: right; width: 100%;border:none;"
                                        readonly="readonly" value='<%# Convert.ToString(Container.DataItem("BLoose"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                                        <input type="hidden" runat="server" id="hidBActLoose" value='<%# Convert.ToString(Container.DataItem("BActLoose"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                                   
                                </td>
                                <td style="width: 14%;">
                                    <asp:Label ID="LblBtype" runat="server" ApplyStyleSheetSkin="true" Text='<%# Convert.ToString(Container.DataItem("BType"),System.Globalization.CultureInfo.CurrentCulture)%>'></asp:Label>
                                </td>
                                <td style="width: 14%; text-align: right;">
                                    <asp:Label ID="LblBMrp" runat="server" ApplyStyleSheetSkin="true" Text='<%# Convert.ToString(Container.DataItem("BMrp"),System.Globalization.CultureInfo.CurrentCulture)%>'></asp:Label>
                                </td>
                                <td style="width: 14%; text-align: right;">
                                    <input type="hidden" runat="server" id="hidTotalAmount" />
                                     <input type="Text" runat="server" id="TxtBAmount" style="text-align: right; width: 100%;border:none;"
                                        readonly="readonly" value='<%# Convert.ToString(Container.DataItem("BAmount"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                                    <asp:Label ID="LblBAmount" runat="server" ApplyStyleSheetSkin="true" Text="0.000" Visible="false"></asp:Label>
                                    <input type="hidden" runat="server" id="hidPRate" value='<%# Convert.ToString(Container.DataItem("BPRate"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                                    <input type="hidden" runat="server" id="hidPurType" value='<%# Convert.ToString(Container.DataItem("BPurType"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                                    <input type="hidden" runat="server" id="hidStrip" value='<%# Convert.ToString(Container.DataItem("BStrip"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                                    <input type="hidden" runat="server" id="hidStockable" value='<%# Convert.ToString(Container.DataItem("BStockable"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                                    <input type="hidden" runat="server" id="hidBatchRod" value='<%# Convert.ToString(Container.DataItem("BBatchRod"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                                    <input type="hidden" runat="server" id="hidQoH" value='<%# Convert.ToString(Container.DataItem("BQoH"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                                    <input type="hidden" runat="server" id="hidSUCode" value='<%# Convert.ToString(Container.DataItem("BSUCode"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                                    <input type="hidden" runat="server" id="hidItnPack" value='<%# Convert.ToString(Container.DataItem("BItnPack"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                                    <input type="hidden" runat="server" id="hidTxCode" value='<%# Convert.ToString(Container.DataItem("BTxCode"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                                    <input type="hidden" runat="server" id="hidTxSlaper" value='<%# Convert.ToString(Container.DataItem("BTxSlaper"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                                    <input type="hidden" runat="server" id="hidDocDt" value='<%# Convert.ToString(Container.DataItem("BDocDt"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                                    <input type="hidden" runat="server" id="hidDocNo" value='<%# Convert.ToString(Container.DataItem("BDocNo"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                                    <input type="hidden" runat="server" id="hidDocType" value='<%# Convert.ToString(Container.DataItem("BDocType"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                                    <input type="hidden" runat="server" id="hidMrpType" value='<%# Convert.ToString(Container.DataItem("BMrpType"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                                    <input type="hidden" runat="server" id="hidItecSlno" value='<%# Convert.ToString(Container.DataItem("BItcSlno"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                                </td>
                            </tr>
                        </ItemTemplate>
                        <FooterTemplate>
                            </table>
                        </FooterTemplate>
                    </asp:Repeater>
                </div>
                <div class="Clear">
                </div>
                <asp:Repeater ID="RptAllData" runat="server" Visible="false">
                    <HeaderTemplate>
                        <table>
                            <tr>
                                <td>
                                </td>
                                <td>
                                </td>
                                <td>
                                </td>
                                <td>
                                </td>
                                <td>
                                </td>
                                <td>
                                </td>
                                <td>
                                </td>
                                <td>
                                </td>
                                <td>
                                </td>
                                <td>
                                </td>
                                <td>
                                </td>
                                <td>
                                </td>
                                <td>
                                </td>
                                <td>
                                </td>
                                <td>
                                </td>
                                <td>
                                </td>
                                <td>
                                </td>
                                <td>
                                </td>
                            </tr>
                    </HeaderTemplate>
                    <ItemTemplate>
                        <tr>
                            <td>
                                <input type="hidden" runat="server" id="hidAMedCode" value='<%# Convert.ToString(Container.DataItem("MedCode"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                            </td>
                            <td>
                                <input type="hidden" runat="server" id="hidAQty" value='<%# Convert.ToString(Container.DataItem("Qty"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                            </td>
                            <td>
                                <input type="hidden" runat="server" id="hidALoose" value='<%# Convert.ToString(Container.DataItem("Loose"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                            </td>
                            <td>
                                <input type="hidden" runat="server" id="hidABatchNo" value='<%# Convert.ToString(Container.DataItem("BatchNo"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                            </td>
                            <td>
                                <input type="hidden" runat="server" id="hidAprate" value='<%# Convert.ToString(Container.DataItem("PRate"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                            </td>
                            <td>
                                <input type="hidden" runat="server" id="hidAAmount" value='<%# Convert.ToString(Container.DataItem("Amount"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                            </td>
                            <td>
                                <input type="hidden" runat="server" id="hidAExpDate" value='<%# Convert.ToString(Container.DataItem("ExpDate"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                            </td>
                            <td>
                                <input type="hidden" runat="server" id="hidAPurType" value='<%# Convert.ToString(Container.DataItem("PurType"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                            </td>
                            <td>
                                <input type="hidden" runat="server" id="hidAMrpType" value='<%# Convert.ToString(Container.DataItem("MrpType"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                            </td>
                            <td>
                                <input type="hidden" runat="server" id="hidAMrp" value='<%# Convert.ToString(Container.DataItem("Mrp"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                            </td>
                            <td>
                                <input type="hidden" runat="server" id="hidAActmrp" value='<%# Convert.ToString(Container.DataItem("ActMrp"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                            </td>
                            <td>
                                <input type="hidden" runat="server" id="hidAStrip" value='<%# Convert.ToString(Container.DataItem("Strip"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                            </td>
                            <td>
                                <input type="hidden" runat="server" id="hidAStockable" value='<%# Convert.ToString(Container.DataItem("Stockable"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                            </td>
                            <td>
                                <input type="hidden" runat="server" id="hidABatchRod" value='<%# Convert.ToString(Container.DataItem("BatchRod"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                            </td>
                            <td>
                                <input type="hidden" runat="server" id="hidAQoH" value='<%# Convert.ToString(Container.DataItem("QoH"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                            </td>
                            <td>
                                <input type="hidden" runat="server" id="hidASUCode" value='<%# Convert.ToString(Container.DataItem("SUCode"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                            </td>
                            <td>
                                <input type="hidden" runat="server" id="hidAItnPack" value='<%# Convert.ToString(Container.DataItem("ItnPack"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                            </td>
                            <td>
                                <input type="hidden" runat="server" id="hidATxCode" value='<%# Convert.ToString(Container.DataItem("TxCode"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                            </td>
                            <td>
                                <input type="hidden" runat="server" id="hidATxSlaper" value='<%# Convert.ToString(Container.DataItem("TxSlaper"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                            </td>
                            <td>
                                <input type="hidden" runat="server" id="hidADocDt" value='<%# Convert.ToString(Container.DataItem("DocDt"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                            </td>
                            <td>
                                <input type="hidden" runat="server" id="hidADocNo" value='<%# Convert.ToString(Container.DataItem("DocNo"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                            </td>
                            <td>
                                <input type="hidden" runat="server" id="hidADocType" value='<%# Convert.ToString(Container.DataItem("DocType"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                            </td>
                            <td>
                                <input type="hidden" runat="server" id="hidAItcSlno" value='<%# Convert.ToString(Container.DataItem("ItcSlno"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                            </td>
                            <td>
                                <input type="hidden" runat="server" id="hidAActQty" value='<%# Convert.ToString(Container.DataItem("ActQty"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                            </td>
                              <td>
                                <input type="hidden" runat="server" id="hidAActLoose" value='<%# Convert.ToString(Container.DataItem("ActLoose"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                            </td>
                        </tr>
                    </ItemTemplate>
                    <FooterTemplate>
                        </table>
                    </FooterTemplate>
                </asp:Repeater>
                <asp:Repeater ID="RptDepIssueDetails" runat="server" Visible="false">
                    <HeaderTemplate>
                        <table>
                            <tr>
                           
                                <td>
                                </td>
                                <td>
                                </td>
                                <td>
                                </td>
                                <td>
                                </td>
                                <td>
                                </td>
                                <td>
                                </td>
                            </tr>
                    </HeaderTemplate>
                    <ItemTemplate>
                        <tr>
                           
                            <td style="width: 24%;">
                                <input type="hidden" runat="server" id="HidItSlno" value='<%# Convert.ToString(Container.DataItem("Slno"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                                <asp:Label ID="lblIssueNo" runat="server" ApplyStyleSheetSkin="true" Text='<%# Convert.ToString(Container.DataItem("IssueNo"),System.Globalization.CultureInfo.CurrentCulture)%>'></asp:Label>
                            </td>
                            <td style="width: 24%;">
                                <asp:Label ID="lblReqDate" runat="server" ApplyStyleSheetSkin="true" Text='<%# Convert.ToString(Container.DataItem("RequestDate"),System.Globalization.CultureInfo.CurrentCulture)%>'></asp:Label>
                            </td>
                            <td style="width: 24%;">
                                <asp:Label ID="lblDepName" runat="server" ApplyStyleSheetSkin="true" Text='<%# Convert.ToString(Container.DataItem("DepName"),System.Globalization.CultureInfo.CurrentCulture)%>'></asp:Label>
                                <input type="hidden" runat="server" id="hdnDepCode" value='<%# Convert.ToString(Container.DataItem("DepCode"),System.Globalization.CultureInfo.CurrentCulture)%>' />
                            </td>
                            <td style="width: 24%;">
                                <asp:Label ID="lblReqNo" runat="server" ApplyStyleSheetSkin="true" Text='<%# Convert.ToString(Container.DataItem("ReqNo"),System.Globalization.CultureInfo.CurrentCulture)%>'></asp:Label>
                                <input type="hidden" runat="server" id="hiditemremoved" value="" />
                            </td>
                           
                            <td style="width: 2%;">
                                <asp:ImageButton ID="imgDelete" runat="server" ApplyStyleSheetSkin="true" ImageUrl="../Img/Clear.png"
                                    Style="padding: 2px" CommandName="DeleteEntry" CommandArgument='<%#Convert.ToString(Container.DataItem("Slno"),System.Globalization.CultureInfo.CurrentCulture)%>'
                                    CssClass="NewButton" ToolTip="Delete Item" />
                            </td>
                             <td style="width: 2%;">
                                <asp:ImageButton ID="ImgView" runat="server" ApplyStyleSheetSkin="true" ImageUrl="../Img/Edit.png"
                                    Style="padding: 2px" CommandName="ViewEntry" CommandArgument='<%# Convert.ToString(Container.DataItem("Slno"),System.Globalization.CultureInfo.CurrentCulture)%>'
                                    CssClass="NewButton" data-req='<%# Convert.ToString(Container.DataItem("ReqNo"),System.Globalization.CultureInfo.CurrentCulture)%>' data-imno='<%# Convert.ToString(Container.DataItem("IssueNo"),System.Globalization.CultureInfo.CurrentCulture)%>' ToolTip="View Item" />
                            </td>
                        </tr>
                    </ItemTemplate>
                    <FooterTemplate>
                        </table>
                    </FooterTemplate>
                </asp:Repeater>
                <div class="bedshift_lin">
                </div>
                <div style="position: fixed; bottom: -4px; left: 0px; width: 100%; padding: 10px;"
                    class="ToolDiv">
                    <asp:Button ID="btnview" runat="server" ApplyStyleSheetSkin="true" Text=" View Previous "
                        CssClass="NewButton" Style="padding: 5px; height: 37px; width: 100px;" TabIndex="6" />
                    <asp:Button ID="BtnSave" runat="server" ApplyStyleSheetSkin="true" Text=" Save "
                        CssClass="NewButton" Style="padding: 5px;
                        height: 37px; width: 100px;" TabIndex="4" />
                    <input name="CloseButton" type="button" class="NewButton" id="CloseButton" value=" Close "
                        style="padding: 5px; height: 37px; width: 100px;" tabindex="5">
                    <asp:Button ID="btndummy" runat="server" ApplyStyleSheetSkin="true" Text=" View Previous "
                        CssClass="NewButton" Style="padding: 5px; height: 37px; width: 100px; display: none;" />
                    <asp:Button ID="BtnCalculate" runat="server" ApplyStyleSheetSkin="true" Text=" Calculate "
                        CssClass="NewButton" Style="padding: 5px; height: 37px; width: 100px; display: none;" />
                </div>
            </ContentTemplate>
        </asp:UpdatePanel>
    </div>
    <!--SummaryDiv"-->
    </form>
</body>
</html>
