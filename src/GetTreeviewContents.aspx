<%@ Page Language="C#" AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.DocView.GetTreeviewContents" %>
