<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="confirmdeletepasswordlist.aspx.vb" Inherits="passwords_shared_confirmdeletepasswordlist" ViewStateEncryptionMode="Always" %>

<!DOCTYPE html>

<html xmlns="http://www.w3.org/1999/xhtml">
<head id="Head1" runat="server">
<link rel="shortcut icon" type="image/x-icon" href="~/images/favicon.ico" />
<link href="~/App_Themes/stylesheet-8000.css" rel="stylesheet" type="text/css" />
<script type="text/javascript" src="/App_JScript/jquery-1.12.4.min.js"></script>
<script type="text/javascript" src="/App_JScript/cs_library-8692.min.js"></script>
    <title></title>
<asp:Literal ID="litHead" runat="server" />
</head>
<body>
<form id="form1" runat="server">
    <telerik:RadScriptManager ID="RadScriptManager1" AsyncPostBackTimeout="3600" runat="server"></telerik:RadScriptManager>
     <telerik:RadAjaxManager ID="RadAjaxManager1" AsyncPostBackTimeout="3600" runat="server">
        <AjaxSettings>
            <telerik:AjaxSetting AjaxControlID="IAgreeCheckbox">
                <UpdatedControls>
                    <telerik:AjaxUpdatedControl ControlID="IAgreeCheckbox" />
                    <telerik:AjaxUpdatedControl ControlID="DeleteButton" UpdatePanelRenderMode="Inline" />
                </UpdatedControls>
            </telerik:AjaxSetting>
        </AjaxSettings>
    </telerik:RadAjaxManager>
    <div id="pageContainer" class="pageContainer" style="height: 100%">
         <div class="title"><asp:Image ID="Image2" runat="server" ImageUrl="~/images/black-active-directory-16.png" ImageAlign="Baseline" />&nbsp;Confirm Password List Deletion</div> 
         <div class="line" style="width: 300px;"></div>  
        <br />
        Please confirm you wish to delete the Password List below - <strong>this is an irreversible process</strong>, where all passwords contained within this Password List will be permanently deleted.

        <br /><br /><br />
        <table style="padding: 0px; border: 0px;">
                <tr>
                <td style="height: 20px; width: 100px;"><asp:Label ID="Label12" runat="server" Text="Site Location: "></asp:Label></td>
                <td style="height: 20px;">
                    <asp:ImageButton ID="SitesImage" runat="server" ImageUrl="~/images/black-building-16.png" CausesValidation="false" style="margin-top: 3px;"/>&nbsp;
                    <asp:Label ID="SiteLocation" runat="server" ForeColor="Black"></asp:Label>
                </td>
            </tr>
            <tr>
                <td style="height: 20px;"><asp:Label ID="Label1" runat="server" Text="Password List: "></asp:Label>
                </td>
                <td style="height: 20px;">
                    <asp:Image ID="PasswordListImage" runat="server" ImageAlign="NotSet" style="margin-bottom: -3px;"/>
                    <asp:Label ID="PasswordList" runat="server"></asp:Label>
                </td>
            </tr>
            <tr>
                <td style="height: 20px;"><asp:Label ID="Label2" runat="server" Text="Tree Path: "></asp:Label>
                </td>
                <td style="height: 20px;"><asp:Label ID="TreePath" runat="server"></asp:Label>
                </td>
            </tr>
            <tr>
                <td style="height: 20px;"><asp:Label ID="Label3" runat="server" Text="Description: "></asp:Label>
                </td>
                <td style="height: 20px;"><asp:Label ID="Description" runat="server"></asp:Label>
                </td>
            </tr>       
        </table>

        <br /><br />
        <div class="line" style="width: 600px;"></div>  

        <asp:CheckBox ID="IAgreeCheckbox" runat="server" AutoPostBack="True" Text="I have read the Information above and confirm I wish to delete this Password List and its contents."></asp:CheckBox><br /><br />
        <asp:LinkButton ID="DeleteButton" runat="server" CssClass="stLink2" causesValidation="False">Delete</asp:LinkButton>
        <asp:LinkButton ID="CancelButton" runat="server" CssClass="stLink2" causesValidation="False" style="margin-right: 20px;">Cancel</asp:LinkButton>
        <br /><br /><br /><br /><br />


        </div>
</form>            
</body>
</html>
