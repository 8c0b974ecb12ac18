<%@ WebHandler Language="C#" Class="UI.EMail.Web.DownloadFiles" %>
