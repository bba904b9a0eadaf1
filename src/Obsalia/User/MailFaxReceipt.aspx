<%@ Page Inherits="Obsalia_User_MailFaxReceipt" %>
<html>
<head runat="server"><title></title></head>
<body>
<form id="form1" runat="server">
  <h1>Mail/Fax Submission Receipt</h1>
  <p>A receipt has been sent to <asp:Label ID="lblEmailAddress" runat="server" />.</p>
  <p><asp:Label ID="lblUserInfo" runat="server" /></p>
  <p><asp:Label ID="lblVehicleTireInfo" runat="server" /></p>
  <table id="tblSoccer" runat="server" style="display:none">
    <tr><td><asp:Label ID="lblSoccerInfo" runat="server" /></td></tr>
  </table>
  <p>Submission type: <asp:Label ID="lblSubmissionType" runat="server" /></p>
  <p>Promotion number: <asp:Label ID="lblObsaliaPromoNumber" runat="server" /></p>
  <p><asp:Label ID="lblBarCode" runat="server" /></p>
  <p>Fax your documents to <asp:Label ID="lblFaxNumber" runat="server" />
    or mail them to PO Box <asp:Label ID="lblPoBox" runat="server" />.</p>
  <p><asp:HyperLink ID="lnkPrintPage" runat="server" NavigateUrl="#" Text="Print this page" /></p>
  <asp:ImageButton ID="btnObsaliaReview" runat="server" ImageUrl="~/Images/ObsaliaReview256x163.jpg"
    AlternateText="Tire reviews" OnClick="btnTrackAd_Click" />
</form>
</body>
</html>
