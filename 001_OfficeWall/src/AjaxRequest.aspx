<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="AjaxRequest.aspx.vb" Inherits="OfficeWall.AjaxRequest" %>
