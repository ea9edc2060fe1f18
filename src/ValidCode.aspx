<%@ Page Inherits="ValtaLor.Controls.ValidCode" AutoEventWireup="true" %>
