<%@ Page Inherits="Example._Default" %>
<%@ Register Assembly="BrineNorWebControls" Namespace="BrineNor.Web.Controls" TagPrefix="bn" %>
<!DOCTYPE html>
<html>
<head><title>CaptchaTurk</title></head>
<body>
  <form id="form1" runat="server">
    <bn:CaptchaTurk ID="Captcha1" runat="server" ConfirmTextboxStyle="captcha-input" RefrehButtonStyle="captcha-refresh" />
    <asp:Button ID="btnCheck" runat="server" Text="Kontrol et" />
    <asp:Label ID="lblResult" runat="server" />
  </form>
</body>
</html>
