<%@ Page Language="VB" MasterPageFile="~/Apps/Polst.Master" Inherits="Apps_SearchRegistrants" Title="Search Registrants" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <script type="text/javascript">
        function PolstFormView(pid) {
            window.open('Forms/PolstFormView.aspx?pid=' + pid, 'PolstFormView', 'width=700,height=600,scrollbars=yes,resizable=yes');
        }
        function NoRegistrantFound() {
            window.open('Forms/NPF/CallForm.aspx?cfid=' + document.getElementById('<%= txtCallFormID.ClientID %>').value, 'NPF', 'width=800,height=700,scrollbars=yes,resizable=yes');
        }
    </script>
    <telerik:RadWindowManager ID="RadWindowManager1" runat="server" />
    <telerik:RadWindow ID="rwPolstFormView" runat="server" />
    <telerik:RadWindow ID="rwNPF" runat="server" />
    <asp:Panel ID="pnlForm" runat="server">
        <input type="hidden" id="txtCallFormID" runat="server" value="-1" />
        <input type="hidden" id="txtNPFCallFormID" runat="server" />
        <asp:Button ID="btnBeginCall" runat="server" Text="Begin Call" CausesValidation="false" />
        <asp:Button ID="btnCancelCall" runat="server" Text="Cancel Call" CausesValidation="false" />
        <asp:Button ID="btnNoRegistrantFound" runat="server" Text="No Registrant Found" CausesValidation="false"
            OnClick="btnCancelCall_Click" OnClientClick="NoRegistrantFound();" />
        <asp:Label ID="lblCurrentCall" runat="server" />
        <asp:UpdatePanel ID="upd1" runat="server">
            <ContentTemplate>
                <asp:Label ID="lblMessage" runat="server" ForeColor="Red" Visible="false" />
                <asp:Panel ID="pnlSearch" runat="server">
                    <table>
                        <tr><td>Last name</td><td><telerik:RadComboBox ID="rcbLastName" runat="server" /></td></tr>
                        <tr><td>First name</td><td><telerik:RadComboBox ID="rcbFirstName" runat="server" /></td></tr>
                        <tr><td>Middle name</td><td><asp:TextBox ID="txtMiddleName" runat="server" /></td></tr>
                        <tr><td>Registry ID</td><td><asp:TextBox ID="txtRegistryID" runat="server" /></td></tr>
                        <tr><td>Birth month / day / year</td><td><asp:TextBox ID="txtBirthMonth" runat="server" Columns="2" />
                            <asp:TextBox ID="txtBirthDay" runat="server" Columns="2" /> <asp:TextBox ID="txtBirthYear" runat="server" Columns="4" /></td></tr>
                        <tr><td>Approximate age</td><td><asp:TextBox ID="txtAge" runat="server" Columns="3" />
                            <asp:RangeValidator ID="RangeValidator1" runat="server" ControlToValidate="txtAge" Type="Integer"
                                MinimumValue="0" MaximumValue="125" ErrorMessage="Age must be a whole number from 0 to 125." /></td></tr>
                        <tr><td>SSN</td><td><asp:TextBox ID="txtSSN" runat="server" />
                            <asp:RegularExpressionValidator ID="RegularExpressionValidator1" runat="server" ControlToValidate="txtSSN"
                                ValidationExpression="\d{3}-?\d{2}-?\d{4}" ErrorMessage="SSN must be 9 digits, as 123-45-6789." /></td></tr>
                        <tr><td>Gender</td><td><asp:RadioButtonList ID="rblGender" runat="server" RepeatDirection="Horizontal">
                            <asp:ListItem Text="Any" Value="" Selected="True" /><asp:ListItem Text="Male" Value="M" /><asp:ListItem Text="Female" Value="F" />
                        </asp:RadioButtonList></td></tr>
                        <tr><td>Address</td><td><asp:TextBox ID="txtAddress" runat="server" /></td></tr>
                        <tr><td>City</td><td><asp:TextBox ID="txtCity" runat="server" /></td></tr>
                        <tr><td>County</td><td><asp:TextBox ID="txtCounty" runat="server" /></td></tr>
                        <tr><td>State</td><td><asp:TextBox ID="txtState" runat="server" Columns="2" /></td></tr>
                        <tr><td>Zip</td><td><asp:TextBox ID="txtZip" runat="server" Columns="10" />
                            <asp:RegularExpressionValidator ID="revZip" runat="server" ControlToValidate="txtZip"
                                ValidationExpression="\d{5}(-\d{4})?" ErrorMessage="Zip must be 5 digits, or 5+4." /></td></tr>
                    </table>
                    <asp:Button ID="btnSearch" runat="server" Text="Search" />
                    <asp:Button ID="btnReset" runat="server" Text="Reset" CausesValidation="false" />
                </asp:Panel>
                <asp:Panel ID="pnlGrid" runat="server" Visible="false">
                    <asp:Label ID="lblMatches" runat="server" />
                    <telerik:RadGrid ID="RadGrid1" runat="server" AutoGenerateColumns="false">
                        <Columns>
                            <asp:BoundColumn DataField="Score" HeaderText="Score" />
                            <asp:TemplateColumn HeaderText="Name">
                                <ItemTemplate><%# Eval("LastName") %>, <%# Eval("FirstName") %> <%# Eval("MiddleName") %></ItemTemplate>
                            </asp:TemplateColumn>
                            <asp:TemplateColumn HeaderText="POLST" />
                            <asp:BoundColumn DataField="RegistryID" HeaderText="Registry ID" />
                            <asp:BoundColumn DataField="DOB" HeaderText="DOB" DataFormatString="{0:d}" />
                            <asp:TemplateColumn HeaderText="Age">
                                <ItemTemplate><%# GetAge(Eval("DOB")) %></ItemTemplate>
                            </asp:TemplateColumn>
                            <asp:BoundColumn DataField="City" HeaderText="City" />
                            <asp:BoundColumn DataField="State" HeaderText="State" />
                        </Columns>
                    </telerik:RadGrid>
                </asp:Panel>
            </ContentTemplate>
        </asp:UpdatePanel>
    </asp:Panel>
</asp:Content>
