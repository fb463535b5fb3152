<%@ WebHandler Language="vb" Class="CalreDor.JSON" %>
