<%@ Page Language="C#" Inherits="agent" AutoEventWireup="false" %>
