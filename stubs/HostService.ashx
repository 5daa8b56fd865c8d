<%-- Stand-in for the hosting SOAP service that 001 signs in through: the address its host-service URL setting names (HostService.vb). --%>
<%@ WebHandler Language="C#" Class="HostService" %>
