<%@ Page Inherits="Welnovel.DNN.Modules.DMX.Download" AutoEventWireup="false" %>
