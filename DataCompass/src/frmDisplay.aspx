<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmDisplay.aspx.vb" Inherits="DataCompass.frmDisplay" %>
