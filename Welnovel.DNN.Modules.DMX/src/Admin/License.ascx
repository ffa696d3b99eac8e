<%@ Control AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.Controls.Admin.License" %>
<div class="dmxLicense" data-moduleid="<%= ModuleId %>" data-trial="<%= License.IsTrialLicense.ToString().ToLower() %>" data-activating="<%= LocalizeString("Activating") %>" data-activated="<%= LocalizeString("Activated") %>">
    <p class="Normal"><%= License.Status() %></p>
    <table class="dmxForm">
        <tr>
            <td class="SubHead"><label for="dmxLicenseTrial"><%= LocalizeString("plTrial") %></label></td>
            <td><input type="checkbox" id="dmxLicenseTrial" class="dmxLicenseTrial" /></td>
        </tr>
        <tr>
            <td class="SubHead"><label for="dmxLicenseEmail"><%= LocalizeString("plAccount") %></label></td>
            <td><input type="text" id="dmxLicenseEmail" class="dmxLicenseEmail" size="40" value="<%= Server.HtmlEncode(License.Email) %>" /></td>
        </tr>
        <tr>
            <td class="SubHead"><label for="dmxLicenseInvoice"><%= LocalizeString("plInvoice") %></label></td>
            <td><input type="text" id="dmxLicenseInvoice" class="dmxLicenseInvoice" size="40" value="<%= Server.HtmlEncode(License.Invoice) %>" /></td>
        </tr>
    </table>
    <p>
        <button type="button" class="dmxLicenseActivate"><%= LocalizeString("cmdActivate") %></button>
        <a class="CommandButton" href="<%= ResolveUrl("~/DesktopModules/Welnovel/DMX/Admin/LicenseManualCall.aspx") %>?TabId=<%= TabId %>"><%= LocalizeString("cmdManual") %></a>
    </p>
    <p class="Normal dmxLicenseResult"></p>
</div>
<p><asp:LinkButton ID="cmdReturn" runat="server" CssClass="CommandButton" resourcekey="cmdReturn" CausesValidation="false" /></p>
