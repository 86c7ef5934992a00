<%@ Application Codebehind="Global.vb" Inherits="DataCompass.Global" Language="vb" %>
