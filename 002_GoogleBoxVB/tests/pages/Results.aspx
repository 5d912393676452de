<%@ Page AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="GoogleBox" Src="~/GoogleBox.ascx" %>
<html><body>
<uc:GoogleBox id="all" runat="server" Key="key" Query="web" />
<uc:GoogleBox id="first" runat="server" Key="key" Query="web" MaxResults="1" FormatString="{0}: {3}" />
</body></html>
