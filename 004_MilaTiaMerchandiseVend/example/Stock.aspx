<%@ Page Title="Stock upkeep" %>
<html><head><meta charset="utf-8" /><title>Stock upkeep</title></head>
<body><form runat="server" enctype="multipart/form-data">
  <h1>Stock upkeep</h1>
  <asp:ValidationSummary ID="Errors" runat="server" />
  <shop:MaintainStockControl ID="Upkeep" runat="server" UploadFolderUrl="~/Uploads" ImageViewerUrl="Image.aspx"
    ViewButtonImageUrl="view.svg" />
  <asp:ScriptManager ID="Scripts" runat="server" />
</form></body></html>
