<%@ Application Codebehind="Global.asax.vb" Inherits="Global_asax" Language="vb" %>
