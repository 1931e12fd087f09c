<%@ WebService Language="VB" Class="Cylaza.Sysatro.RestAPI.MediwareLabAPI" %>
