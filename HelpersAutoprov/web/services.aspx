<%@ Page Language="C#" Inherits="services" %>
