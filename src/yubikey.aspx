<%@ Page Language="vb" AutoEventWireup="false" MaintainScrollPositionOnPostback="false" CodeBehind="yubikey.aspx.vb" ViewStateEncryptionMode="Always"  Inherits="logins_yubikey" Debug="true"%>
<%@ Import Namespace="System.Web.Optimization" %>

<!DOCTYPE html>

<html xmlns="http://www.w3.org/1999/xhtml">
<head id="Head1" runat="server">
    <link rel="shortcut icon" type="image/x-icon" href="~/images/favicon.ico" />
    <link href="~/App_Themes/stylesheet-8000.css" type="text/css" rel="stylesheet" />
<script type="text/javascript" src="/App_JScript/jquery-1.12.4.min.js"></script>
<script type="text/javascript" src="/App_JScript/cs_library-8692.min.js"></script>
    <title></title>

    <asp:Literal ID="litHead" runat="server"></asp:Literal>
<style type="text/css">
    html, body, form
    {
        height: 100%;
        margin: 0;
        padding: 0;
        overflow: hidden;
    }
    
    #centered
    {
        width: 500px;
        position: absolute;
        top: 50%;
        left: 50%;
        background-color: #cdcdcd;
        padding: 1px;
        margin: -200px auto auto -250px; /* text-align: center; */
    }

    .titleHeader {
        text-align: right; 
        vertical-align: top; 
        width: 470px; /* needs to be 30px less than the #centered width above so it displays right aligned, cross browser*/
    }
</style>
<telerik:RadCodeBlock ID="RadCodeBlock1" runat="server">
<script type="text/javascript">
    function clickLogonButton() {
        window.location.href = document.getElementById('LogonButton').href;
    }

    function clickLogonButton2() {
        updateStatus('Status: Checking credentials.....');
        window.location.href = document.getElementById('LogonButton2').href;
    }

    function updateStatus(strStatus) {
        document.getElementById("StatusLabel").innerHTML = strStatus;
        return true;
    }

  </script>
</telerik:RadCodeBlock>
</head>
<body class="LoginBaseColor">
<form id="form1" runat="server">
<telerik:RadScriptManager ID="RadScriptManager1" runat="server" AsyncPostBackTimeout="3600"></telerik:RadScriptManager>
<asp:Timer ID="Timer1" runat="server" Interval="1000" Enabled="false" />
<asp:Timer ID="Timer2" runat="server" Interval="1000" Enabled="false" />
    <telerik:RadAjaxManager id="RadAjaxManager1" runat="server" AsyncPostBackTimeout="3600">
        <AjaxSettings> 
            <telerik:AjaxSetting AjaxControlID="LogonButton">
                <UpdatedControls>
                    <telerik:AjaxUpdatedControl ControlID="StatusLabel" />
                </UpdatedControls> 
            </telerik:AjaxSetting> 

            <telerik:AjaxSetting AjaxControlID="LogonButton2">
                <UpdatedControls>
                    <telerik:AjaxUpdatedControl ControlID="StatusLabel" />
                </UpdatedControls> 
            </telerik:AjaxSetting> 

            <telerik:AjaxSetting AjaxControlID="Timer1">
                <UpdatedControls>
                    <telerik:AjaxUpdatedControl ControlID="StatusLabel" />
                </UpdatedControls> 
            </telerik:AjaxSetting> 

            
        </AjaxSettings> 
    </telerik:RadAjaxManager>
    <div id="centered">
        <table cellspacing="0" cellpadding="0" style="width: 100%; background-color: white; border-style: none;">
            <tr>
                <td style="vertical-align: top;">
                    <table cellspacing="0" cellpadding="0" style="width: 100%;">
                        <tr>
                            <td class="LoginDialogTitleBaseColor" style="vertical-align: top; height: 30px; color: white; font-size: 14px; padding-top: 4px; padding-left: 8px;">
                                <asp:Label ID="DialogTitleLabel" runat="server"></asp:Label>
                            </td>
                        </tr>
                     </table>
                    <div style="float: left; padding: 10px 15px 10px 15px;">
                         <table cellspacing="0" cellpadding="0" style="width: 100%;">
                            <tr>
                                <td class="titleHeader">
                                    <div style="float: right;" class="title2">
                                    <img id="Logo" runat="server" src="/images/logos/dialog_logo.png" alt="" border="0" /><br />
                                    Yubikey Authentication</div>
                                </td>
                            </tr>
                            <tr>
                                <td style="vertical-align: top;">
                                    <div class="titleUnderline" style="width: 100%; margin-top: 10px;">&nbsp;Login</div>
                                    <div style="text-align: left; padding-top: 5px; padding-left: 0px;">
                                        Please enter your Yubikey Password to authenticate.
                                        <br />
                                        <br />
                                        <br />
                                        <table cellpadding="0" cellspacing="0">
                                         <tr>
                                            <td style="width: 135px; height: 30px;"><strong>Yubikey Password</strong></td>
                                            <td><asp:TextBox ID="YubiKeyPassword" runat="server" Width="240px"
                                                    TextMode="Password" AutoCompleteType="Disabled" autocomplete="off" 
                                                    onkeydown="if (event.keyCode == 13) { clickLogonButton(); return false; }"></asp:TextBox>&nbsp;
                                                <asp:LinkButton ID="LogonButton" runat="server" CssClass="stLink2" Text="Logon" />
                                            </td>
                                        </tr>
                                       </table>
                                    </div>
                                </td>
                            </tr>
                            <tr>
                                <td valign="top" style="text-align: center;">
                                    <br />
                                    <asp:Label ID="StatusLabel" runat="server" Height="15px" 
                                        Visible="true" Text="">Status: Awaiting Login</asp:Label>
                                    <br />
                                </td>
                            </tr>
                        </table>
                    </div>
                </td>
            </tr>
        </table>
        <asp:LinkButton ID="LogonButton2" runat="server" Text="Logon" style="display: none;" />
    </div>
</form>            
</body>
</html>
