<%@ Page %><shop:DisplayImageControl ID="StockImage" runat="server" />
