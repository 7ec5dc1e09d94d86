<%@ WebHandler Language="C#" Class="stubs_signin" %>
