<%@ Application Language="C#" Inherits="DravoVel.Global" %>
