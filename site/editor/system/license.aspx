<%@ Page Language="VB" MasterPageFile="~/editor/builder/mp_editor.master" AutoEventWireup="false" Inherits="editor_system_license" CodeFile="license.aspx.vb" %>

<asp:Content ID="Content1" ContentPlaceHolderID="cph_01" runat="Server">

<div class="div_holder">
    <asp:Label ID="lbl_licenseInfo" runat="server" />
</div>

<div class="div_holder">
    <table cellpadding="3" cellspacing="0" id="tbl_upload" style="margin:10px;" runat="server">
        <tr>
            <td><asp:Label ID="lbl_Upload" runat="server" /></td>
        </tr>
        <tr>
            <td><asp:FileUpload ID="upl_Upload" runat="server" /></td>
        </tr>
        <tr>
            <td><asp:Button ID="btn_Load" runat="server" /></td>
        </tr>
    </table>
</div>

</asp:Content>
