<%@ Application Language="C#" Inherits="cfdiWebFenbevia.Global_asax" %>
