<%@ WebHandler Language="VB" Class="StartHandler" %>
