<%@ Page AutoEventWireup="false" Inherits="SampleVB.Progress" %>
<html>
<head><title>Upload progress</title></head>
<body>
<form id="form1" runat="server">
    <div><asp:Label id="downloaded" runat="server" /></div>
    <div style="width: 400px; border: 1px solid black"><div id="bar" runat="server" style="width: 0%; background: blue">&nbsp;</div></div>
    <div>Speed: <asp:Label id="speed" runat="server" /></div>
    <div>Time left: <asp:Label id="time" runat="server" /></div>
    <div>File: <asp:Label id="file" runat="server" /></div>
</form>
</body>
</html>
