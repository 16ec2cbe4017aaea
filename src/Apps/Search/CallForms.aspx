<%@ Page Language="VB" MasterPageFile="~/Apps/Polst.Master" Inherits="Apps_Search_CallForms" Title="Call Forms" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <script type="text/javascript">
        function EditCallForm(cfid, found, pid) {
            if (found) window.open('../Forms/PolstFormView.aspx?pid=' + pid, 'PolstFormView', 'width=700,height=600,scrollbars=yes,resizable=yes');
            else window.open('../Forms/NPF/CallForm.aspx?cfid=' + cfid, 'NPF', 'width=800,height=700,scrollbars=yes,resizable=yes');
        }
        // Called by the call form window after a delete.
        function refreshGrid(arg) {
            __doPostBack('<%= RadAjaxManager1.UniqueID %>', arg ? 'RebindAndNavigate' : 'Rebind');
        }
    </script>
    <telerik:RadAjaxManager ID="RadAjaxManager1" runat="server" />
    <telerik:RadWindowManager ID="RadWindowManager1" runat="server" />
    <telerik:RadWindow ID="rwPolstFormView" runat="server" />
    <telerik:RadWindow ID="rwPF" runat="server" />
    <telerik:RadWindow ID="rwNPF" runat="server" />
    <asp:Panel ID="pnlForm1" runat="server">
        Calls of the last <asp:TextBox ID="txtDaysToGet" runat="server" Text="7" Columns="3" /> days
        <asp:Button ID="btnGetCallForms" runat="server" Text="Get Call Forms" />
        <asp:RequiredFieldValidator ID="rfvDaysToGet" runat="server" ControlToValidate="txtDaysToGet" ErrorMessage="Enter a number of days." />
        <asp:RangeValidator ID="rvDaysToGet" runat="server" ControlToValidate="txtDaysToGet" Type="Integer"
            MinimumValue="1" MaximumValue="365" ErrorMessage="Days must be a whole number from 1 to 365." />
        <asp:Label ID="lblMessage" runat="server" ForeColor="Red" Visible="false" />
        <telerik:RadGrid ID="RadGrid1" runat="server" DataSourceID="ObjectDataSource3" AutoGenerateColumns="false"
            AllowPaging="true" PageSize="10" AllowFilteringByColumn="true">
            <Columns>
                <asp:BoundColumn DataField="CallFormID" HeaderText="Call Form" />
                <asp:BoundColumn DataField="SearchStartedAt" HeaderText="Began" />
                <asp:BoundColumn DataField="CallTakenBy" HeaderText="Taken By" />
                <asp:TemplateColumn HeaderText="Result">
                    <ItemTemplate><%# TransformResult(Eval("Result"), Eval("CallFormID"), Eval("ParticipantID")) %></ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="ParticipantID" HeaderText="Participant" />
                <asp:TemplateColumn>
                    <ItemTemplate>
                        <asp:ImageButton ID="btniDelete" runat="server" ImageUrl="~/Images/Delete.gif" Width="16" Height="16" AlternateText="Delete" ToolTip="Delete"
                            CommandArgument='<%# Eval("CallFormID") %>' OnClick="btniDelete_Click" CausesValidation="false"
                            OnClientClick="return confirm('Delete this call form?');" />
                    </ItemTemplate>
                </asp:TemplateColumn>
            </Columns>
        </telerik:RadGrid>
        <asp:ObjectDataSource ID="ObjectDataSource3" runat="server" TypeName="Polst.BusinessLogic.CallFormProvider" SelectMethod="GetCallForms">
            <SelectParameters>
                <asp:ControlParameter Name="daysToGet" ControlID="txtDaysToGet" PropertyName="Text" Type="Int32" />
            </SelectParameters>
        </asp:ObjectDataSource>
    </asp:Panel>
</asp:Content>
