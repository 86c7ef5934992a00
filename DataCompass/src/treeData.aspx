<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="treeData.aspx.vb" Inherits="DataCompass.treeData" %>
