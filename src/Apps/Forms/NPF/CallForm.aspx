<%@ Page Language="VB" Inherits="Apps_Forms_NPF_CallForm" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>No Registrant Found Call Form</title>
    <style type="text/css">.aspNetDisabled { pointer-events: none; color: gray; }</style>
    <script type="text/javascript">
        function CloseAndRebind(arg) {
            if (window.opener && window.opener.refreshGrid) window.opener.refreshGrid(arg);
            window.close();
        }
        function CloseAndReset() {
            CloseAndRebind(null);
        }
    </script>
</head>
<body>
    <form id="form1" runat="server">
        <h3>No Registrant Found</h3>
        <asp:Label ID="lblMessage" runat="server" ForeColor="Red" Visible="false" />
        <asp:ValidationSummary ID="ValidationSummary1" runat="server" />
        <table>
            <tr id="trwDelete" runat="server"><td colspan="2">
                <asp:LinkButton ID="btnlDelete" runat="server" Text="Delete this call form" CausesValidation="false"
                    OnClientClick="return confirm('Delete this call form?');" /></td></tr>
            <tr><td>Search began</td><td><telerik:RadDateTimePicker ID="rtpSearchBegan" runat="server" /></td></tr>
            <tr><td>Search ended</td><td><telerik:RadDateTimePicker ID="rtpSearchEnded" runat="server" />
                <asp:CustomValidator ID="cvSearchEnded" runat="server" Text="*" ErrorMessage="Enter when the search ended." /></td></tr>
            <tr><td>Medic unit</td><td><asp:DropDownList ID="ddlMedicUnit" runat="server" />
                <asp:CustomValidator ID="rvMedicUnit" runat="server" Text="*" ErrorMessage="Choose a medic unit or a hospital, not both." /></td></tr>
            <tr><td>MRH consult</td><td><asp:RadioButtonList ID="rblMRHConsult" runat="server" RepeatDirection="Horizontal">
                <asp:ListItem Text="Yes" Value="Y" /><asp:ListItem Text="No" Value="N" /></asp:RadioButtonList>
                <asp:CustomValidator ID="cvMRHConsult" runat="server" Text="*" ErrorMessage="Answer MRH consult for a medic unit." /></td></tr>
            <tr><td>Hospital</td><td><asp:DropDownList ID="ddlHospital" runat="server" /></td></tr>
            <tr><td>Reason not found</td><td><asp:DropDownList ID="ddlNotFoundReason" runat="server" />
                <asp:RangeValidator ID="rvNotFound" runat="server" ControlToValidate="ddlNotFoundReason" Type="Integer"
                    MinimumValue="1" MaximumValue="2147483647" Text="*" EnableClientScript="false" ErrorMessage="Choose why no registrant was found." /></td></tr>
            <tr><td>Request reason</td><td><asp:DropDownList ID="ddlRequestReason" runat="server" />
                <asp:RangeValidator ID="rvRequestReason" runat="server" ControlToValidate="ddlRequestReason" Type="Integer"
                    MinimumValue="1" MaximumValue="2147483647" Text="*" EnableClientScript="false" ErrorMessage="Choose the reason of the request." /></td></tr>
            <tr><td>Call taken by</td><td><asp:DropDownList ID="ddlTakenBy" runat="server" /></td></tr>
            <tr><td>Call recorded by</td><td><asp:DropDownList ID="ddlRecordedBy" runat="server" /></td></tr>
            <tr><td>Call taken at</td><td><asp:DropDownList ID="ddlCallTakenAt" runat="server" />
                <asp:RangeValidator ID="RangeValidator2" runat="server" ControlToValidate="ddlCallTakenAt" Type="Integer"
                    MinimumValue="1" MaximumValue="2147483647" Text="*" EnableClientScript="false" ErrorMessage="Choose the call station." /></td></tr>
            <tr><td>Notes</td><td><asp:TextBox ID="txtNote" runat="server" TextMode="MultiLine" Rows="4" Columns="50" />
                <tblv:TextBoxLengthValidator ID="tblvNotes" runat="server" ControlToValidate="txtNote" MaximumLength="500"
                    Text="*" ErrorMessage="Notes may be at most 500 characters." /></td></tr>
        </table>
        <asp:Button ID="btnSubmit" runat="server" Text="Submit" />
    </form>
</body>
</html>
