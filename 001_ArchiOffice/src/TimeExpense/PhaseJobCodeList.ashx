<%@ WebHandler Language="C#" Class="ArchiOffice.PhaseJobCodeList" %>
