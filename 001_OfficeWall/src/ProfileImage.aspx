<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="ProfileImage.aspx.vb" Inherits="OfficeWall.ProfileImage" %>
