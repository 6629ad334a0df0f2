<%@ Control Language="C#" AutoEventWireup="true" CodeBehind="DefineUser.aspx.cs" Inherits="QAChartWeb.DefineUser" %>
