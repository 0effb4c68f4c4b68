<%@ Page AutoEventWireup="false" CodeBehind="Vellelia.aspx.vb" Inherits="Fennoren.InternalSales.Transaction.Vellelia" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Vellelia</title>
</head>
<body>
    <form id="form1" runat="server">
    </form>
</body>
</html>
