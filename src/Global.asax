<%@ Application Language="C#" Inherits="LiveSupport.Global_asax" %>
