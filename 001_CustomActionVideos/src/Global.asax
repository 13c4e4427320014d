<%@ Application Inherits="CustomActionVideos.Global" %>
