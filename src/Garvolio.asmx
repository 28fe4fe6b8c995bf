<%@ WebService Language="VB" Class="BrimeVan.Garvolio" %>
