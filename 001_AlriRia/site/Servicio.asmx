<%@ WebService Language="C#" Class="AlriRiaSite.Servicio" %>
