<%@ WebHandler Language="VB" Class="SeperationLookup" %>
