<%@ Application Inherits="ResearchPane.Global" %>
