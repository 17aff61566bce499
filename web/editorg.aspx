<%@ Page Language="C#" Inherits="EditOrg" AutoEventWireup="false" %>
