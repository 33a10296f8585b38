<%-- The class is Global_asax in App.dll; Mono has no VB compiler for the page, so the page itself is C#. --%>
<%@ Application Inherits="Global_asax" Language="C#" %>
