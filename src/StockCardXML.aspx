<%@ Page AutoEventWireup="false" Inherits="Inventory_DataXML_StockCardXML" %>
