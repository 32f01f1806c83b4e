<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="Upload.aspx.vb" Inherits="OfficeWall.Upload" %>
