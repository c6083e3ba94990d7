<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FA_OPMarking.aspx.vb" Inherits="FA_OPMarking" %>
<!DOCTYPE html>
<html>
<head>
    <title>OP Account Marking</title>
    <script src="node_modules/jquery/dist/jquery.min.js"></script>
    <style>.active { font-weight: bold; } .list { position: absolute; background: #fff; border: 1px solid #999; }</style>
    <script>
        function SetVisibility(mode) {
            $('.data').toggle(mode != 'N');
            $('#btnMarkPending').parent().toggle(mode == 'A');
        }
        function SetActiveButtonClass(id) {
            $('#btnMarkPending, #btnMarked, #btnTotal').removeClass('active');
            $('#' + id).addClass('active');
        }
        function ShowError(type, message) { $('#msg').text(type + ': ' + message); }
        function Lookup(input, type) {
            PageMethods.LoadAjax({ Type: type, sFilter: input.value, CtrlId: input.id }, function (html) {
                CloseList();
                $('<div id="list" class="list"></div>').html(html).insertAfter(input);
            });
        }
        function CloseList() { $('#list').remove(); }
        function SelectAccount(desc, code, ctrlId) {
            $('#' + ctrlId).val(desc).siblings('input[type=hidden]').val(code);
            CloseList();
        }
        function SelectProcedure(desc, pdCode, ouCode, ctrlId) {
            $('#' + ctrlId).val(desc);
            $('#txtSelProc, #hdnProcCode').val(pdCode);
            $('#hdnOutletCode').val(ouCode);
            CloseList();
        }
    </script>
</head>
<body>
    <div id="msg"></div>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" EnablePageMethods="true" />
        <asp:UpdatePanel ID="UpdatePanel1" runat="server">
            <ContentTemplate>
                <asp:UpdateProgress ID="divLoadMessage" runat="server"><ProgressTemplate>Loading...</ProgressTemplate></asp:UpdateProgress>
                <input type="text" id="txtProcSearch" placeholder="Search procedure" onkeyup="Lookup(this, 'Proc')" />
                <select id="txtSelProc" runat="server" onchange="$('#hdnProcCode').val(this.value); $('#hdnOutletCode').val('');"></select>
                <input type="button" id="counterok" runat="server" value="OK" />
                <input type="hidden" id="hdnProcCode" runat="server" />
                <input type="hidden" id="hdnOutletCode" runat="server" />
                <div class="data">
                    <label>Pending <input type="button" id="btnMarkPending" runat="server" /></label>
                    <label>Mapped <input type="button" id="btnMarked" runat="server" /></label>
                    <label>Total <input type="button" id="btnTotal" runat="server" /></label>
                    <input type="text" id="txtSearch" runat="server" />
                    <input type="button" id="btnView" runat="server" value="View" />
                    <input type="button" id="btnClear" runat="server" value="Clear" />
                    <asp:GridView ID="grdMarking" runat="server" AllowPaging="true" PageSize="10" AutoGenerateColumns="false">
                        <Columns>
                            <asp:TemplateField HeaderText="Outlet"><ItemTemplate>
                                <%# Eval("OU_CODE") %><input type="hidden" id="hdnOUCode" runat="server" value='<%# Eval("OU_CODE") %>' />
                            </ItemTemplate></asp:TemplateField>
                            <asp:TemplateField HeaderText="MO"><ItemTemplate>
                                <%# Eval("MO_CODE") %><input type="hidden" id="hdnMoCode" runat="server" value='<%# Eval("MO_CODE") %>' />
                            </ItemTemplate></asp:TemplateField>
                            <asp:TemplateField HeaderText="Sub"><ItemTemplate>
                                <%# TrimString(Eval("SUB_DESC"), 25) %><input type="hidden" id="hdnDepCode" runat="server" value='<%# Eval("SUB_CODE") %>' />
                            </ItemTemplate></asp:TemplateField>
                            <asp:TemplateField HeaderText="Account"><ItemTemplate>
                                <input type="text" id="txtAccount" runat="server" value='<%# Eval("ACC_DESC") %>' onkeyup="Lookup(this, 'Account')" />
                                <input type="hidden" id="hdnAccCode" runat="server" value='<%# Eval("ACC_CODE") %>' />
                            </ItemTemplate></asp:TemplateField>
                            <asp:TemplateField HeaderText="Discount Account"><ItemTemplate>
                                <input type="text" id="txtDiscAccount" runat="server" value='<%# Eval("DISC_DESC") %>' onkeyup="Lookup(this, 'Account')" />
                                <input type="hidden" id="hdndiscAccCode" runat="server" value='<%# Eval("DISC_CODE") %>' />
                            </ItemTemplate></asp:TemplateField>
                            <asp:TemplateField HeaderText="Status"><ItemTemplate>
                                <asp:DropDownList ID="cmbstatus" runat="server" SelectedValue='<%# Eval("STATUS") %>'>
                                    <asp:ListItem Value="A">Active</asp:ListItem>
                                    <asp:ListItem Value="I">Inactive</asp:ListItem>
                                </asp:DropDownList>
                            </ItemTemplate></asp:TemplateField>
                            <asp:TemplateField HeaderText="Saved"><ItemTemplate><%# DateNULLcheck(Eval("SAVED_ON")) %></ItemTemplate></asp:TemplateField>
                        </Columns>
                    </asp:GridView>
                    <input type="button" id="btSave" runat="server" value="Save" />
                </div>
                <input type="hidden" id="hdnAttrId" runat="server" />
            </ContentTemplate>
        </asp:UpdatePanel>
    </form>
</body>
</html>
