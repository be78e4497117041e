<%@ Application Inherits="CALNENIX.API.Wsdl.GlobalApplication" %>
