<%@ WebHandler Language="vb" Class="CalreDor.JSONDB" %>
