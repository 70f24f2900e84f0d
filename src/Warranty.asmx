<%@ WebService Language="VB" Class="Cylatia.Web.SCWS.ServiceImplementation.Warranty" %>
