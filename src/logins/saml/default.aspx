<%@ Page AutoEventWireup="false" Inherits="logins_saml_default" %>
<form id="form1" runat="server"></form>
