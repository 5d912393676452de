<%@ Control AutoEventWireup="false" Inherits="GoogleBoxVB.GoogleBox" %>
<asp:Label id="resultList" runat="server" />
