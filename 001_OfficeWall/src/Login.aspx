<%@ Page Language="C#" MasterPageFile="~/Site.Master" AutoEventWireup="false" CodeBehind="Login.aspx.vb" Inherits="OfficeWall.Login" %>
<asp:Content ID="LoginContent" ContentPlaceHolderID="MainContent" runat="server">
    <div>User name <asp:TextBox ID="txtUserName" runat="server" /></div>
    <div>Password <asp:TextBox ID="txtPassword" runat="server" TextMode="Password" /></div>
    <asp:Button ID="btnLogin" runat="server" Text="Sign in" />
    <asp:Label ID="lblMessage" runat="server" />
</asp:Content>
