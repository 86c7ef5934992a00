<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmStartSession.aspx.vb" Inherits="DataCompass.frmStartSession" %>
