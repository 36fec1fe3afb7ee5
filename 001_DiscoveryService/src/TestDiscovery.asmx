<%@ WebService Language="C#" Class="DiscoveryService.TestDiscovery" %>
