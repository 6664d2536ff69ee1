<%@ Page Language="C#" Inherits="WebCodeEntrySite.DefaultPage" AutoEventWireup="false" %>
<%@ Register TagPrefix="rx" Namespace="Ralnorix.WebCodeEntry" Assembly="RalnorixWebCodeEntry" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Installation code</title></head>
<body>
  <form id="form1" runat="server">
    <p>Enter your installation code:</p>
    <rx:WebCodeEntryControl ID="CodeEntry" runat="server" EnableControl="InstallButton" />
    <asp:Button ID="InstallButton" runat="server" Text="Install" Enabled="false" />
    <p><asp:Label ID="Result" runat="server" /></p>
  </form>
</body>
</html>
