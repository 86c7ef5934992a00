<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="frmSetTree.aspx.vb" Inherits="DataCompass.frmSetTree" %>
