<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="Logout.aspx.vb" Inherits="OfficeWall.Logout" %>
