<%@ Control Language="C#" AutoEventWireup="false" Inherits="LiveSupport.ctlPoweredby" %>
<div class="footer">Live support plug-in</div>
