<%@ Page Language="vb" AutoEventWireup="false" Inherits="CalreDor.MySession" %>
