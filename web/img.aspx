<%@ Page Language="C#" Inherits="img" AutoEventWireup="false" %>
