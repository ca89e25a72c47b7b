<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="createyubikeysecretkey.aspx.vb" debug="true" Inherits="logins_createyubikeysecretkey" enableSessionState="True" enableEventValidation="true" ValidateRequest="true" ViewStateEncryptionMode="Always" %>
<%@ Register assembly="Telerik.Web.UI" namespace="Telerik.Web.UI" tagprefix="telerik" %>

<html xmlns="http://www.w3.org/1999/xhtml">
<head id="Head1" runat="server">
    <link rel="shortcut icon" type="image/x-icon" href="~/images/favicon.ico" />
    <link href="~/App_Themes/stylesheet-8000.css" rel="stylesheet" type="text/css" />
<script type="text/javascript" src="/App_JScript/jquery-3.4.1.min.js"></script>
<script type="text/javascript" src="/App_JScript/cs_library-8806.min.js"></script>
    <title></title>
<asp:literal runat="server" id="litHead" />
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
        width: 720px;
        position: absolute;
        top: 50%;
        left: 50%;
        background-color: #cdcdcd;
        padding: 1px;
        margin: -250px auto auto -400px; /* text-align: center; */
    }

    .titleHeader {
        text-align: right; 
        vertical-align: top; 
        width: 590px; /* needs to be 30px less than the #centered width above so it displays right aligned, cross browser*/
    }
</style>

<script type="text/javascript">

    function clickLogonButton() {
        updateStatus('Status: Checking credentials.....');
        window.location.href = document.getElementById('LoginButton').href;
    }

    function updateStatus(strStatus) {
        document.getElementById("StatusLabel").innerHTML = strStatus;
        return true;
    }

    function RepositionDiv() {
        $('#centered').css({ top: '50%', left: '50%', margin: '-' + ($('#centered').height() / 2) + 'px auto auto -400px' });
    }

    function SecretSpecified() {
        $("#YubiKeyPassword").focus();
    }
</script>
</head>
<body class="LoginBaseColor">
<form id="form1" runat="server">
<telerik:RadScriptManager ID="RadScriptManager1" runat="server" AsyncPostBackTimeout="3600">

    </telerik:RadScriptManager>
    <asp:Timer ID="Timer1" runat="server" Interval="1000" Enabled="False"></asp:Timer>
    <telerik:RadAjaxManager ID="RadAjaxManager1" runat="server" AsyncPostBackTimeout="3600">
        <AjaxSettings>
            <telerik:AjaxSetting AjaxControlID="GenerateYubiKeyOTPSecretButton">
                <UpdatedControls>
                    <telerik:AjaxUpdatedControl ControlID="MainPanel" UpdatePanelRenderMode="Inline" />
                </UpdatedControls>
            </telerik:AjaxSetting>
            <telerik:AjaxSetting AjaxControlID="Timer1">
                <UpdatedControls>
                    <telerik:AjaxUpdatedControl ControlID="StatusLabel" />
                </UpdatedControls>
            </telerik:AjaxSetting>
        </AjaxSettings>
    </telerik:RadAjaxManager>
     <telerik:RadAjaxPanel ID="MainPanel" runat="server" Width="100%" Height="100%" CssClass="mainPanel">
    <div id="centered">
        <table cellspacing="0" cellpadding="0" style="width: 100%; background-color: white; border-style: none;">
            <tr>
                <td style="vertical-align: top;">
                    <table cellspacing="0" cellpadding="0" style="width: 100%;">
                        <tr>
                             <td class="LoginDialogTitleBaseColor" style="vertical-align: top; height: 30px; color: white; font-size: 14px; padding-top: 4px; padding-left: 8px;">
                                <asp:Label runat="server" ID="DialogTitleLabel"></asp:Label>
                            </td>
                        </tr>
                     </table>
                    <div style="float: left; padding: 10px 15px 10px 15px;">
                         <table cellspacing="0" cellpadding="0" style="width: 100%;">
                            <tr>
                                <td class="titleHeader">
                                    <div style="float: right;" class="title2">
                                    <img id="Logo" runat="server" alt="" src="/images/logos/dialog_logo.png" border="0" /><br />
                                    YubiKey Authentication</div>
                                </td>
                            </tr>
                            <tr>
                                <td style="vertical-align: top;">
                                    <div class="titleUnderline" style="width: 100%; margin-top: 10px;">&nbsp;Login</div>
                                    <div style="text-align: left; padding-top: 5px; padding-left: 0px;">
                                        You must first specify your YubiKey Authentication settings before you can proceed, using the instructions below:
                                            <br /><br />
                                            1. Yubico OTP - give the Secret Key field focus, and press the button on your YubiKey
                                            <br />
                                            2. TOTP - Generate a QR Code and use the Yubico Authenticator App to scan the QR Code in
                                            <br />
                                            3. HOTP - Using the Yubico Personalization tool, copy and paste the HOTP Secret Key from the tool into the field below

                                         <br /><br /><br />
                                        <table style="padding: 0px; border: 0px;">
                                                <tr>
                                                    <td style="vertical-align: top; height: 20px;"><strong>Authentication Type:</strong></td>
                                                    <td style="vertical-align: top; height: 20px; width: 3px;"></td>
                                                    <td style="vertical-align: top; height: 20px;">
                                                         <telerik:RadComboBox ID="YubiType" runat="server" Skin="Metro" Width="155" DropDownWidth="155" CausesValidation="false" AutoPostBack="true">
                                                              <Items>
                                                                  <telerik:RadComboBoxItem Text="Yubico OTP" Value="0" />
                                                                  <telerik:RadComboBoxItem Text="OATH – TOTP" Value="1" />
                                                                  <telerik:RadComboBoxItem Text="OATH – HOTP" Value="2" />
                                                              </Items>

                                                         </telerik:RadComboBox>
                                                    </td>
                                                </tr>
                                                <tr>
                                                    <td style="vertical-align: top; height: 20px;"><strong>Time Step:</strong></td>
                                                    <td style="vertical-align: top; height: 20px; width: 3px;"></td>
                                                    <td style="vertical-align: top; height: 20px;">
                                                         <asp:TextBox ID="YubiTOTPTimeStep" runat="server" MaxLength="100" Width="151px" Text="" ></asp:TextBox> Generally 30 or 60 seconds
                                                    </td>
                                                </tr>
                                                <tr>
                                                    <td style="vertical-align: top; height: 20px;"><strong>Token Clock Drift:</strong></td>
                                                    <td style="vertical-align: top; height: 20px; width: 3px;"></td>
                                                    <td style="vertical-align: top; height: 20px;">
                                                         <asp:TextBox ID="YubiTOTPClockDrift" runat="server" MaxLength="100" Width="151px" Text="" ></asp:TextBox> How many seconds your token has drifted over time
                                                    </td>
                                                </tr>
                                                <tr>
                                                    <td style="vertical-align: top; height: 20px;"><strong>Counter:</strong></td>
                                                    <td style="vertical-align: top; height: 20px; width: 3px;"></td>
                                                    <td style="vertical-align: top; height: 20px;">
                                                         <asp:TextBox ID="YubiHOTPUserCounter" runat="server" MaxLength="100" Width="151px" Text="" ></asp:TextBox> What the current Counter is for your token
                                                    </td>
                                                </tr>
                                                <tr>
                                                    <td style="vertical-align: top; height: 20px;"><strong>HOTP Digits:</strong></td>
                                                    <td style="vertical-align: top; height: 20px; width: 3px;"></td>
                                                    <td style="vertical-align: top; height: 20px;">
                                                         <asp:TextBox ID="YubiHOTPOTPDigits" runat="server" MaxLength="100" Width="151px" Text="" ></asp:TextBox> Generally 6 or 8 digits (for Counter-Based authentication)
                                                    </td>
                                                </tr>
                                            <tr>
                                                    <td style="vertical-align: top; height: 20px;"><strong>Secret Key:</strong></td>
                                                    <td style="vertical-align: top; height: 20px; width: 3px;"></td>
                                                    <td style="vertical-align: top; height: 20px;">
                                                         <asp:TextBox ID="YubiSecretKey" runat="server" Width="300px" TextMode="Password" onkeydown = "if (event.keyCode == 13) { SecretSpecified(); return false; }"></asp:TextBox> &nbsp;
                                                        <telerik:RadButton runat="server" SkinID="Metro" id="GenerateYubiKeyOTPSecretButton" Text="Generate" ToolTip="Click to generate a new random Secret Key" style="margin-top: -2px;"  />
                                                    </td>
                                                </tr>
                                            </table>
                                        <br />

                                        <div class="line" style="width: 100%;"></div>  

                                        <table style="padding: 0px; border: 0px;">
                                             <tr>
                                                 <td style="vertical-align: top; text-align:center; width: 100%;">
                                                     <div id="QRCodeDiv" runat="server" visible="false">
                                                     <telerik:RadBarcode ID="YubiKeyOTPBarcode" runat="server" style="margin-top: -12px; margin-left: 150px;" Type="QRCode" Width="220" Height="220">
                                                        <QRCodeSettings  />
                                                    </telerik:RadBarcode>
                                                        <br />
                                                        <div class="line" style="width: 100%;"></div> 
                                                     </div>
                                                 </td>
                                             </tr>
                                            <tr>
                                                 <td style="vertical-align: top; text-align:center; height: 25px; width: 100%;">
                                                     <strong>YubiKey Password:</strong>&nbsp;<asp:TextBox ID="YubiKeyPassword" runat="server" Width="303px" TextMode="Password" AutoCompleteType="Disabled" autocomplete="off" onkeydown = "if (event.keyCode == 13) { clickLogonButton(); return false; }" style="margin-left: 20px;"></asp:TextBox>&nbsp;
                                                     <asp:LinkButton runat="server" class="stLink2" ID="LoginButton" Text="Login" ></asp:LinkButton>
                                                 </td>
                                             </tr>
                                            <tr>
                                                <td valign="top" style="text-align: center;">
                                                    <br />
                                                    <asp:Label runat="server" ID="StatusLabel" Visible="true" Text="" Height="15" style="padding-left: 30px;">Status: Awaiting Login</asp:Label>
                                                    <br />
                                                </td>
                                            </tr>
                                        </table>
                                    </div>
                                </td>
                            </tr>
                        </table>
                    </div>
                </td>
            </tr>
        </table>
    </div>
         </telerik:RadAjaxPanel>

    <ASP:RegularExpressionValidator runat="server" ID="RegularExpressionValidator4" ControlToValidate="YubiTOTPTimeStep" Display="None" ValidationExpression="\b\d+\b" ErrorMessage="Please enter a positive integer value for the TOTP Time Step setting" />
    <ASP:RegularExpressionValidator runat="server" ID="RegularExpressionValidator5" ControlToValidate="YubiHOTPUserCounter" Display="None" ValidationExpression="\b\d+\b" ErrorMessage="Please enter a positive integer value for the HOTP Counter field" />
    <ASP:RegularExpressionValidator runat="server" ID="RegularExpressionValidator6" ControlToValidate="YubiTOTPClockDrift" Display="None" ValidationExpression="\b\d+\b" ErrorMessage="Please enter a positive integer value for the Token Clock Drift setting" />
    <ASP:RegularExpressionValidator runat="server" ID="RegularExpressionValidator1" ControlToValidate="YubiHOTPOTPDigits" Display="None" ValidationExpression="\b\d+\b" ErrorMessage="Please enter a positive integer value for the HOTP Number of Digits setting" />
    <ASP:RequiredFieldValidator runat="server" ID="RequiredFieldValidator2" ControlToValidate="YubiTOTPTimeStep" Display="None" ErrorMessage="TOTP Time Step is a required field" />
    <ASP:RequiredFieldValidator runat="server" ID="RequiredFieldValidator1" ControlToValidate="YubiTOTPClockDrift" Display="None" ErrorMessage="Token Click Drift is a required field" />
    <ASP:RequiredFieldValidator runat="server" ID="RequiredFieldValidator3" ControlToValidate="YubiHOTPUserCounter" Display="None" ErrorMessage="HOTP Counter is a required field" />
    <ASP:RequiredFieldValidator runat="server" ID="RequiredFieldValidator4" ControlToValidate="YubiHOTPOTPDigits" Display="None" ErrorMessage="HOTP Number of Digits is a required field" />
</form>            
</body>
</html>
