<%@ WebService Language="VB" Class="Cylaza.Sysatro.RestAPI.PatientService" %>
