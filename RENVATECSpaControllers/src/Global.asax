<%@ Application Codebehind="Global.asax.cs" Inherits="RENVATEC.Spa.WebApiApplication" Language="C#" %>
