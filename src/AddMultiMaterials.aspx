<%@ Page AutoEventWireup="false" Inherits="Inventory_AddMultiMaterials" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title>Add materials</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:HiddenField ID="hdfDocumentID" runat="server" />
        <asp:HiddenField ID="hdfDocumentShopID" runat="server" />
        <asp:HiddenField ID="hdfIndexList" runat="server" />
        <asp:HiddenField ID="hdfTotalrecord" runat="server" Value="0" />
        <div style="display:none">
            <asp:Label ID="lh1" runat="server" /><asp:Label ID="lh2" runat="server" /><asp:Label ID="lh3" runat="server" />
            <asp:Label ID="lh4" runat="server" /><asp:Label ID="lh5" runat="server" /><asp:Label ID="lM1" runat="server" /><asp:Label ID="lM2" runat="server" />
        </div>
        <asp:Label ID="msgResponse" runat="server" ForeColor="Red" />
        <div id="condition" runat="server">
            <asp:Label ID="lb1" runat="server" />
            <asp:DropDownList ID="ddlMaterialGroup" runat="server" AutoPostBack="true" />
            <asp:Label ID="lb4" runat="server" Text="Department" />
            <asp:DropDownList ID="ddlMaterialDept" runat="server" AutoPostBack="true" />
            <div id="responseText" runat="server"></div>
            <button id="btnDoload" runat="server" type="button">Save materials</button>
        </div>
        <button id="btnClosewindow" runat="server" type="button">Close</button>
    </form>
    <script type="text/javascript">
        // an amount typed into a row is written at once (Action=1)
        document.addEventListener('change', function (e) {
            var t = e.target;
            if (t.className != 'txtMV') return;
            var x = new XMLHttpRequest();
            x.open('GET', location.pathname + location.search + '&Action=1&id=' + t.id + '&Qty=' + encodeURIComponent(t.value) +
                '&mGroup=' + document.getElementById('ddlMaterialGroup').value + '&mDept=' + document.getElementById('ddlMaterialDept').value);
            x.send();
        });
    </script>
</body>
</html>
