<%@ Application Inherits="GoogleResearchLibraryVBNet.Global" %>
