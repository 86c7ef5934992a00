<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="SetSession.aspx.vb" Inherits="DataCompass.SetSession" %>
