<%@ Page Language="C#" %>
<%@ Register TagPrefix="ez" Namespace="EzZipCode" Assembly="EzZipCode" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8"><title>EzZipCode</title></head>
<body>
<form runat="server">
<ez:EzZipCode id="Zip" runat="server" />
</form>
</body>
</html>
