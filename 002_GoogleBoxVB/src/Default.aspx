<%@ Page AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="GoogleBox" Src="GoogleBox.ascx" %>
<html>
<head><title>GoogleBox</title></head>
<body>
  <!-- Key: put your own key of the search service here -->
  <uc:GoogleBox id="googleBox" runat="server" Query="mono" Key="YOUR-KEY" />
</body>
</html>
