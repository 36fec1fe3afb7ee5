<%@ WebService Class="GoogleSearch.GoogleSearchService" %>
