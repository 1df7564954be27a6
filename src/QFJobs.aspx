<%@ Page Language="C#" AutoEventWireup="false" Inherits="TelviLor.QFJobs" %>
