<%@ Page Inherits="Inventory_PrefinishDocument" %>
<%@ Register TagPrefix="uc" TagName="Menu" Src="~/UserControl/Menu.ascx" %>
<%@ Register TagPrefix="uc" TagName="Footer" Src="~/UserControl/Footer.ascx" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title>Prefinish Document</title>
    <style>
        .row0 { background: #f4f4f4; }
        .lines { border-collapse: collapse; width: 100%; }
        .lines th, .lines td { border: 1px solid #ccc; padding: 2px 6px; }
    </style>
    <script>
        // the select-all box that chk holds ticks the line boxes
        document.addEventListener('change', function (e) {
            if (e.target.id !== 'chks_11') return;
            var boxes = document.querySelectorAll('.chks_12');
            for (var i = 0; i < boxes.length; i++) boxes[i].checked = e.target.checked;
        });
    </script>
</head>
<body>
<form id="form1" runat="server">
    <uc:Menu ID="menu" runat="server" />
    <h2><asp:Label ID="lt" runat="server" /></h2>
    <div>
        <button id="btnCreateDocument" runat="server" type="button"></button>
        <button id="btnCreateDocumentfromTemplate" runat="server" type="button"></button>
        <button id="btnSearchRequestDocument" runat="server" type="button">Request Document</button>
        <button id="btnSeachDocument" runat="server" type="button"></button>
        <button id="btnSave" runat="server" type="button"></button>
        <button id="btnTemplate" runat="server" type="button" visible="false"></button>
        <button id="btnAppove" runat="server" type="button"></button>
        <button id="btnCancelDocment" runat="server" type="button"></button>
        <button id="btnPreview" runat="server" type="button" visible="false"></button>
        <button id="btnPrint" runat="server" type="button"></button>
    </div>
    <asp:HiddenField ID="hdfDocumentID" runat="server" />
    <asp:HiddenField ID="hdfDocumentShopID" runat="server" />
    <asp:HiddenField ID="hdfIndexList" runat="server" />
    <h3><asp:Label ID="lbDocumentName" runat="server" /></h3>
    <table>
        <tr>
            <td><asp:Label ID="lb1" runat="server" /></td>
            <td><asp:Label ID="lbDocumentStatus" runat="server" /></td>
            <td><asp:Label ID="lb2" runat="server" /></td>
            <td><asp:Label ID="lbDocumentNumber" runat="server" /></td>
        </tr>
        <tr>
            <td><asp:Label ID="lb3" runat="server" /></td>
            <td>
                <asp:DropDownList ID="ddlInv" runat="server" AutoPostBack="true" />
                <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="ddlInv" Text="*" EnableClientScript="false" />
            </td>
            <td><asp:Label ID="lb6" runat="server" /></td>
            <td><asp:TextBox ID="txtInvoice" runat="server" /></td>
        </tr>
        <tr>
            <td><asp:Label ID="lb4" runat="server" /></td>
            <td><asp:DropDownList ID="ddlToInv" runat="server" /></td>
            <td><asp:Label ID="lb5" runat="server" /></td>
            <td>
                <asp:DropDownList ID="RdoDocs_DdlDay" runat="server" />
                <asp:DropDownList ID="RdoDocs_DdlMonth" runat="server" />
                <asp:DropDownList ID="RdoDocs_DdlYear" runat="server" />
            </td>
        </tr>
        <tr>
            <td><asp:Label ID="lb7" runat="server" /></td>
            <td>
                <asp:DropDownList ID="RdoDues_DdlDay" runat="server" />
                <asp:DropDownList ID="RdoDues_DdlMonth" runat="server" />
                <asp:DropDownList ID="RdoDues_DdlYear" runat="server" />
            </td>
            <td><asp:Label ID="lb8" runat="server" /></td>
            <td><asp:TextBox ID="txtNote" runat="server" TextMode="MultiLine" /></td>
        </tr>
    </table>
    <table class="lines">
        <thead>
            <tr>
                <th>#</th>
                <th><span id="chk" runat="server"></span></th>
                <th><asp:Label ID="lh1" runat="server" /></th>
                <th><asp:Label ID="lh2" runat="server" /></th>
                <th><asp:Label ID="lh3" runat="server" /></th>
                <th><asp:Label ID="lh4" runat="server" /></th>
                <th></th>
            </tr>
        </thead>
        <tbody>
            <asp:Label ID="tr1" runat="server" />
            <tr id="trEdit" runat="server">
                <td><button id="btnDelete" runat="server" type="button"></button></td>
                <td><button id="btnCancelMaterial" runat="server" type="button"></button></td>
                <td>
                    <asp:TextBox ID="txtCode" runat="server" AutoPostBack="true" Columns="10" />
                    <button id="btnSearchMaterial" runat="server" type="button">...</button>
                </td>
                <td><asp:Label ID="lbMaterialName" runat="server" /></td>
                <td><asp:TextBox ID="txtAmount" runat="server" Columns="8" /></td>
                <td><asp:DropDownList ID="ddlUnit" runat="server" /></td>
                <td>
                    <button id="btnSaveMaterial" runat="server" type="button"></button>
                    <asp:HiddenField ID="hdfMaterialID" runat="server" />
                    <asp:HiddenField ID="hdfMaterialUnitID" runat="server" />
                    <asp:HiddenField ID="hdfDocDetailID" runat="server" />
                </td>
            </tr>
            <asp:Label ID="tr2" runat="server" />
        </tbody>
        <asp:Label ID="ft" runat="server" />
    </table>
    <div id="responseText" runat="server">
        <asp:Label ID="msgResponse" runat="server" ForeColor="Red" />
    </div>
    <uc:Footer ID="Footer1" runat="server" />
</form>
</body>
</html>
