<%@ WebService Language="VB" CodeBehind="ServiceInventory.asmx.vb" Class="ServiceInventory" %>
