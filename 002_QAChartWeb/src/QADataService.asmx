<%@ WebService Language="C#" CodeBehind="QADataService.asmx.cs" Class="QAChartWeb.QAService" %>
