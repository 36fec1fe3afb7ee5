<%@ WebService Class="GoogleResearchLibraryVBNet.ResearchRegistration" %>
