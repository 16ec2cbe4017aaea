<%@ Page Language="VB" %>
<!DOCTYPE html>
<html>
<head><title>POLST Data</title></head>
<body>
    <form id="form1" runat="server">
        <asp:DetailsView ID="dvParticipant" runat="server" DataSourceID="odsParticipant" />
        <asp:ObjectDataSource ID="odsParticipant" runat="server" TypeName="Polst.BusinessLogic.ParticipantProvider" SelectMethod="GetParticipant">
            <SelectParameters>
                <asp:QueryStringParameter Name="participantID" QueryStringField="pid" Type="Int32" />
            </SelectParameters>
        </asp:ObjectDataSource>
    </form>
</body>
</html>
