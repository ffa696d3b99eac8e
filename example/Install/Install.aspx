<%@ Page AutoEventWireup="false" Inherits="DotNetNuke.Services.Install.Install" %>
