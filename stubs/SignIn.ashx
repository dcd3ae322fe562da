<%@ WebHandler Language="VB" Class="SignIn" %>
