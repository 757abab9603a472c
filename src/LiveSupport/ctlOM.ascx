<%@ Control Language="C#" AutoEventWireup="false" Inherits="LiveSupport.ctlOM" %>
<div class="footer">Operators answer from the messaging server</div>
