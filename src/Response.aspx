<%@ Page AutoEventWireup="false" Inherits="generictx.response" %>
