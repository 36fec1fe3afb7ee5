<%@ WebService Class="ResearchPane.QueryProcessor" %>
