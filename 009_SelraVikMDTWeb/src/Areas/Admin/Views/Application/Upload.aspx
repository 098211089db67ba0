<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage" %>
<%-- Uploads an MDT Applications.xml: "Synchronize" also removes the applications the file lacks, "Update" keeps them. --%>
<asp:Content ContentPlaceHolderID="TitleContent" runat="server">Upload Applications.xml</asp:Content>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>Upload Applications.xml</h2>
    <form method="post" action="<%: Url.Action("Upload") %>" enctype="multipart/form-data">
        <p><input type="file" name="ApplicationsXml" accept=".xml" /></p>
        <p><label><input type="radio" name="Synchronize" value="Synchronize" checked="checked" /> Synchronize (remove the applications the file lacks)</label>
           <label><input type="radio" name="Synchronize" value="Update" /> Add and update only</label></p>
        <input type="submit" name="UploadXML" value="Upload" />
        <input type="submit" name="UploadXML" value="<%: MyRes.MDTResources.Cancel %>" />
    </form>
</asp:Content>
