<%@ Application Language="C#" Inherits="excel_syncfusion.Global" %>
