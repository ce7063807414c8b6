<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="default.aspx.vb" Inherits="admin_passwordresetportal_securitygroups_default" %>
<%@ Register Assembly="Telerik.Web.UI" Namespace="Telerik.Web.UI" TagPrefix="telerik" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Password Reset Portal - Security Groups</title>
    <asp:Literal ID="litHead" runat="server" />
    <telerik:RadCodeBlock ID="RadCodeBlock1" runat="server">
        <script type="text/javascript">
            function displayPopupMessage(text) {
                var box = document.getElementById('popupMessage');
                box.textContent = text;
                box.style.display = 'block';
                setTimeout(function () { box.style.display = 'none'; }, 4000);
            }
            function syncProcessComplete() {
                displayPopupMessage('Manual Synchronization Complete.');
            }
        </script>
    </telerik:RadCodeBlock>
</head>
<body>
    <form id="form1" runat="server">
        <telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
        <telerik:RadAjaxManager ID="RadAjaxManager1" runat="server" />
        <div id="popupMessage" class="popupMessage" style="display: none"></div>
        <telerik:RadAjaxPanel ID="MainPanel" runat="server">
            <div class="pageHeader">
                <asp:Image ID="Image2" runat="server" ImageUrl="~/images/securitygroups.png" AlternateText="" />
                <span class="pageTitle">Security Groups</span>
            </div>
            <p class="pageDescription">Active Directory Security Groups whose members may use the Password Reset Portal.</p>
            <telerik:RadCodeBlock ID="RadCodeBlock2" runat="server">
                <script type="text/javascript">
                    function confirmDelete(link) {
                        return link.textContent != 'Delete' || confirm('Are you sure you want to delete this Security Group?');
                    }
                </script>
            </telerik:RadCodeBlock>
            <telerik:RadGrid ID="RadGrid1" runat="server" AllowPaging="True" PageSize="10" AllowFilteringByColumn="True" AutoGenerateColumns="False">
                <MasterTableView DataKeyNames="SecurityGroupID,SecurityGroupName,ADDomainNetBIOS,ObjectSID,FQDN,PrivilegedAccountID,ADDomainLDAP,DomainControllerFQDN,ADSyncTime">
                    <Columns>
                        <telerik:GridTemplateColumn UniqueName="Actions" HeaderText="Actions" AllowFiltering="False">
                            <ItemTemplate>
                                <telerik:RadMenu ID="RadMenu1" runat="server" OnItemClick="RadMenu1_ItemClick" OnClientItemClicking="confirmDelete">
                                    <Items>
                                        <telerik:RadMenuItem Text="View Members" />
                                        <telerik:RadMenuItem Text="Manual Synchronization" />
                                        <telerik:RadMenuItem Text="Delete" />
                                    </Items>
                                </telerik:RadMenu>
                            </ItemTemplate>
                        </telerik:GridTemplateColumn>
                        <telerik:GridTemplateColumn UniqueName="SecurityGroupName" DataField="SecurityGroupName" HeaderText="Security Group Name">
                            <ItemTemplate>
                                <asp:LinkButton ID="EditSecurityGroupLink" runat="server" CssClass="stLink" CommandName="EditSecurityGroup" CommandArgument='<%# Eval("SecurityGroupID") & "¿" & Eval("SecurityGroupName") %>' Text='<%# Eval("SecurityGroupName") %>' />
                            </ItemTemplate>
                        </telerik:GridTemplateColumn>
                        <telerik:GridBoundColumn UniqueName="ADDomainNetBIOS" DataField="ADDomainNetBIOS" HeaderText="Domain" />
                        <telerik:GridBoundColumn UniqueName="ADSyncTime" DataField="ADSyncTime" HeaderText="Last Synchronized" AllowFiltering="False" />
                    </Columns>
                </MasterTableView>
            </telerik:RadGrid>
            <div class="buttonBar">
                <asp:LinkButton ID="AddADSGButton" runat="server" CssClass="stLink" Text="Add" />
                <asp:LinkButton ID="DebugGroupMembershipButton" runat="server" CssClass="stLink" Text="Debug Group Membership" />
                <asp:LinkButton ID="DebugSyncDataButton" runat="server" CssClass="stLink" Text="Debug Sync Data" />
                <div id="GridActions" runat="server" class="gridActions">
                    <telerik:RadComboBox ID="GridActionsComboBox" runat="server" AutoPostBack="True">
                        <Items>
                            <telerik:RadComboBoxItem Text="Grid Layout Actions..." Value="Grid Layout Actions..." />
                            <telerik:RadComboBoxItem Text="Page Size 10" Value="10" />
                            <telerik:RadComboBoxItem Text="Page Size 20" Value="20" />
                            <telerik:RadComboBoxItem Text="Page Size 50" Value="50" />
                            <telerik:RadComboBoxItem Text="Page Size 100" Value="100" />
                            <telerik:RadComboBoxItem Text="Show All" Value="0" />
                            <telerik:RadComboBoxItem Text="Save Grid Layout" Value="Save" />
                        </Items>
                    </telerik:RadComboBox>
                </div>
            </div>
        </telerik:RadAjaxPanel>
    </form>
</body>
</html>
