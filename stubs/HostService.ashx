<%@ WebHandler Language="C#" Class="HostService" %>
