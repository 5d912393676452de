<%@ Application Inherits="GoogleBoxVB.Global" %>
