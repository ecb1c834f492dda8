<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="CRMNewSLAPolicy.aspx.vb" Inherits="CRM_CRMNewSLAPolicy" %>

<!DOCTYPE html>
<html>
<head runat="server">
    <title id="titName" runat="server">New SLA Policy</title>
    <script type="text/javascript">
        function ShowError(type, message) {
            var msg = document.getElementById('divMessage');
            msg.className = type;
            msg.innerHTML = '';
            msg.appendChild(document.createTextNode(type + ': ' + message));
        }
    </script>
</head>
<body>
    <form id="frmHome" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <div id="divMessage"></div>
        <asp:UpdatePanel ID="UpdatePanle1" runat="server">
            <ContentTemplate>
                <table>
                    <tr>
                        <td>SLA Policy Name</td>
                        <td><input type="text" id="txtslapolicy" runat="server" maxlength="100" />
                            <input type="hidden" id="hidslapolicy" runat="server" /></td>
                        <td>Status</td>
                        <td><select id="cmbActive" runat="server">
                            <option value="Y">Active</option>
                            <option value="N">Inactive</option>
                        </select></td>
                    </tr>
                    <tr>
                        <td>Description</td>
                        <td colspan="3"><textarea id="txtpolicydesc" runat="server" rows="2" cols="60"></textarea></td>
                    </tr>
                </table>
                <table>
                    <tr>
                        <th>Priority</th>
                        <th>Respond Within</th>
                        <th>Resolve Within</th>
                        <th>Operational Hours</th>
                        <th>Escalation Email</th>
                    </tr>
                    <asp:Repeater ID="rptslapolicy" runat="server">
                        <ItemTemplate>
                            <tr>
                                <td><%# Eval("CP_NAME") %>
                                    <input type="hidden" id="hidcpcode" runat="server" value='<%# Eval("CP_CODE") %>' /></td>
                                <td><asp:TextBox ID="txtResp" runat="server" Columns="5" />
                                    <asp:DropDownList ID="ddlResp" runat="server" /></td>
                                <td><asp:TextBox ID="txtResv" runat="server" Columns="5" />
                                    <asp:DropDownList ID="ddlResv" runat="server" /></td>
                                <td><asp:DropDownList ID="ddlopeartionalHrs" runat="server" /></td>
                                <td><asp:DropDownList ID="ddlescalation" runat="server" /></td>
                            </tr>
                        </ItemTemplate>
                    </asp:Repeater>
                </table>
                <asp:Button ID="btnSave" runat="server" Text="Save" />
                <asp:Button ID="btClose" runat="server" Text="Close" UseSubmitBehavior="false"
                    OnClientClick="window.parent.$('#CallingPageDiv').dialog('close'); return false;" />
                <input type="hidden" id="hdnSlno" runat="server" />
            </ContentTemplate>
        </asp:UpdatePanel>
    </form>
</body>
</html>
