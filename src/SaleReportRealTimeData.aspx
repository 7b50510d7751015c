<%@ Page AutoEventWireup="false" Inherits="PromiseData_SaleReportRealTimeData" %>
