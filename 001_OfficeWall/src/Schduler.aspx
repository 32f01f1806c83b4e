<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="Schduler.aspx.vb" Inherits="OfficeWall.Schduler" %>
