<%@ Page Inherits="PrinoRen.Web.Example.SignPage" ValidateRequest="false" %>
<%@ Register Assembly="PrinoRenWeb" Namespace="PrinoRen.Web.UI" TagPrefix="prinoren" %>
<html>
<head><title>PrinoRen SignPanel</title></head>
<body>
  <form id="SignForm" runat="server">
    <prinoren:SignPanel ID="SignPanel1" runat="server" ClientCryptoProvidersFolderPath=".">
      <p>I order three boxes of green tea.</p>
      <p>Note: <asp:TextBox ID="Note" runat="server" /></p>
    </prinoren:SignPanel>
    <asp:Button ID="SignButton" runat="server" Text="Sign" />
    <asp:Label ID="Result" runat="server" />
  </form>
</body>
</html>
