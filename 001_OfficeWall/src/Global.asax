<%@ Application Language="C#" Inherits="OfficeWall.Global_asax" %>
