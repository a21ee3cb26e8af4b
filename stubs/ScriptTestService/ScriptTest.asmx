<%-- Stand-in for the ScriptTest SOAP service that the PellaVikselvorio client (002) calls. --%>
<%@ WebService Language="C#" Class="ScriptTestService.ScriptTest" %>
