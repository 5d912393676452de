<%@ Page AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="GoogleBox" Src="~/GoogleBox.ascx" %>
<html><body>
<uc:GoogleBox id="box" runat="server" Query="mono" />
</body></html>
