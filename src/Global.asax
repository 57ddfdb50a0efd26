<%@ Application Codebehind="Global.asax.vb" Inherits="PasswordstateMobile.MvcApplication" Language="VB" %>
