<%@ Page Language="C#" Inherits="EzZipCode.Tests.HostPage" %>
<%@ Register TagPrefix="ez" Namespace="EzZipCode" Assembly="EzZipCode" %>
<html><body><form runat="server"><ez:EzZipCode id="Zip" runat="server" /></form></body></html>
