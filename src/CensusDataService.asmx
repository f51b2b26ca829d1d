<%@ WebService Language="VB" CodeBehind="CensusDataService.vb" Class="LorvaRa.CensusDataService" %>
