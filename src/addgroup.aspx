<%@ Page Language="C#" AutoEventWireup="false" Inherits="admin_passwordresetportal_securitygroups_addgroup" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Add Security Group</title>
    <asp:Literal ID="litHead" runat="server" />
    <telerik:RadCodeBlock ID="RadCodeBlock1" runat="server">
        <script type="text/javascript">
            function insufficientLicenses(name) {
                alert("There are not enough licenses to add the members of the security group " + name + ".");
            }
        </script>
    </telerik:RadCodeBlock>
</head>
<body>
    <form id="form1" runat="server">
        <telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
        <telerik:RadAjaxManager ID="RadAjaxManager1" runat="server" />
        <asp:Image ID="Image2" runat="server" AlternateText="Security Groups" />
        <telerik:RadAjaxPanel ID="MainPanel" runat="server">
            <telerik:RadTabStrip ID="RadTabStrip1" runat="server">Security Group Details</telerik:RadTabStrip>
            <telerik:RadMultiPage ID="RadMultiPage1" runat="server">
                <telerik:RadPageView ID="SecurityGroupDetailsPage" runat="server">
                    <p>
                        <asp:Label ID="SecurityGroupLabel" runat="server" AssociatedControlID="SecurityGroupName" Text="Security Group Name:" />
                        <asp:TextBox ID="SecurityGroupName" runat="server" />
                        <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="SecurityGroupName" ErrorMessage="Please enter a Security Group Name." Text="*" />
                        <asp:ImageButton ID="SearchButton" runat="server" AlternateText="Search" />
                        <telerik:RadComboBox ID="ADDomainComboBox" runat="server" AutoPostBack="true" />
                    </p>
                    <p>
                        <asp:Label ID="Label1" runat="server" AssociatedControlID="Description" Text="Description:" />
                        <asp:TextBox ID="Description" runat="server" />
                    </p>
                    <telerik:RadAjaxLoadingPanel ID="RadAjaxLoadingPanel1" runat="server" Visible="false">
                        <asp:Image ID="loadingImage1" runat="server" AlternateText="Loading..." />
                    </telerik:RadAjaxLoadingPanel>
                    <telerik:RadAjaxPanel ID="RadAjaxPanel1" runat="server">
                        <asp:ImageButton ID="ViewDetailsButton" runat="server" AlternateText="View Details" />
                        <telerik:RadListBox ID="SecurityGroupListBox" runat="server" SelectionMode="Multiple" />
                    </telerik:RadAjaxPanel>
                </telerik:RadPageView>
            </telerik:RadMultiPage>
            <p><asp:Label ID="StatusLabel" runat="server" /></p>
            <p>
                <asp:LinkButton ID="SaveButton" runat="server" Text="Save" />
                <asp:LinkButton ID="SaveAddButton" runat="server" Text="Save &amp; Add" />
                <asp:LinkButton ID="CancelButton" runat="server" Text="Cancel" CausesValidation="false" />
            </p>
            <telerik:RadAjaxLoadingPanel ID="RadAjaxLoadingPanel2" runat="server" Visible="false">
                <asp:Image ID="loadingImage2" runat="server" AlternateText="Loading..." />
            </telerik:RadAjaxLoadingPanel>
        </telerik:RadAjaxPanel>
        <asp:ValidationSummary ID="ValidationSummary1" runat="server" />
    </form>
</body>
</html>
