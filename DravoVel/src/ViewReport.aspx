<%@ Page Language="C#" AutoEventWireup="false" EnableSessionState="true" Inherits="DravoVel.ViewReport" %>
