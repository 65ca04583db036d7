<%@ Application Inherits="orAspWebRoot.Global" Language="C#" %>
