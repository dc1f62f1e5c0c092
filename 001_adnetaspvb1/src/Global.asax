<%@ Application Inherits="adnetaspvb1.Global" %>
