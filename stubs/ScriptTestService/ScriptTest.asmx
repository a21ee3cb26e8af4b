<%@ WebService Language="C#" Class="ScriptTestService.ScriptTest" %>
