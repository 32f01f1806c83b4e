<%@ Application Language="C#" CodeBehind="Global_asax.vb" Inherits="OfficeWall.Global_asax" %>
