<%@ Page AutoEventWireup="false" Inherits="generictx.WebForm1" %>
