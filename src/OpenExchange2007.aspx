<%@ Page Language="C#" AutoEventWireup="false" Inherits="Exchange2007.OpenExchange2007" %>
