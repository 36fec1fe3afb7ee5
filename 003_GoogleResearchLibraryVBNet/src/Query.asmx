<%@ WebService Class="GoogleResearchLibraryVBNet.QueryProcessor" %>
