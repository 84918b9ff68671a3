<%@ Page AutoEventWireup="false" Inherits="SampleVB._Default" %>
<%@ Register TagPrefix="upl" Namespace="Zalsaria.Upload" Assembly="Zalsaria.Upload" %>
<html>
<head><title>Upload</title></head>
<body>
<form id="form1" runat="server" enctype="multipart/form-data">
    <input type="file" id="soubor" name="soubor" />
    <upl:Button id="submit_btn" runat="server" Text="Upload" />
    <asp:Panel id="result" runat="server" Visible="false">
        <table id="vysledek" runat="server">
            <tr><td>File</td><td><asp:Label id="file_name" runat="server" /></td></tr>
            <tr><td>Size</td><td><asp:Label id="file_size" runat="server" /></td></tr>
            <tr><td>Average speed</td><td><asp:Label id="avg_speed" runat="server" /></td></tr>
            <tr><td>Total time</td><td><asp:Label id="total_time" runat="server" /></td></tr>
        </table>
    </asp:Panel>
</form>
</body>
</html>
