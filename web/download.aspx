<%@ Page Language="C#" Inherits="download" AutoEventWireup="true" %>
