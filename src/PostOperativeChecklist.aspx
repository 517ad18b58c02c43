<%@ Page AutoEventWireup="false" Inherits="Theatre_PostOperativeChecklist" %>
<!DOCTYPE html>
<html>
<head>
    <title>Post-operative checklist</title>
    <script type="text/javascript">
        function ShowError(title, message) {
            alert(title + ': ' + message);
        }
    </script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <span id="EntryDate" runat="server"></span>
        <asp:UpdatePanel ID="UpdatePanel1" runat="server">
            <ContentTemplate>
                <asp:PlaceHolder ID="plhChkList" runat="server" />
                <asp:Button ID="btnSave" runat="server" Text="Save" />
                <button id="btnPrev" runat="server" type="button">Previous</button>
                <button id="btnSkip" runat="server" type="button">Skip</button>
            </ContentTemplate>
        </asp:UpdatePanel>
    </form>
</body>
</html>
