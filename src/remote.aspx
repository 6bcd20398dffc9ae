<%@ Page Language="C#" AutoEventWireup="false" Inherits="cfdiWebFenbevia.remote" %>
<form id="form1" runat="server"></form>
