<%@ Page AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="GoogleBox" Src="~/GoogleBox.ascx" %>
<html><body>
<uc:GoogleBox id="box" runat="server" Key="key" Query="mono" ErrorMessage="The search is down" />
</body></html>
