<%@ Page AutoEventWireup="false" Inherits="DotNetNuke.Framework.FilesPage" %>
