<%@ Page Language="C#" AutoEventWireup="false" Inherits="excel_syncfusion.WebForm1" %>
<html>
<head><title>WebForm1</title></head>
<body>
  <form id="Form1" method="post" runat="server">
    <asp:Button id="Button5" runat="server" Text="Leer libro4.xls" />
    <asp:Button id="Button1" runat="server" Text="Abrir FormulaTemplate.xls" />
    <asp:TextBox id="TextBox2" runat="server" />
    <asp:Label id="Label1" runat="server" />
  </form>
</body>
</html>
