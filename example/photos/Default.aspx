<%@ Page %>
<%@ Register Assembly="LorleroWebControls" Namespace="Lorlero.WebControls" TagPrefix="lorlero" %>
<html>
<head><title>Gallery</title></head>
<body>
  <form runat="server">
    <lorlero:Gallery ID="Gallery1" runat="server" Columns="2" Rows="2" />
  </form>
</body>
</html>
