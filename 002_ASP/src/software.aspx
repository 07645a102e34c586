<%@ Page Language="VB" AutoEventWireup="false" CodeFile="software.aspx.vb" Inherits="software" ValidateRequestMode="Disabled" %>
