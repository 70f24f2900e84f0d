<%@ WebService Language="VB" Class="GetNextReferenceNumber" %>
