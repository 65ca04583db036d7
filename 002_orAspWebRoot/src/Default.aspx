<%@ Page Language="C#" Inherits="orAspWebRoot._Default" %>
