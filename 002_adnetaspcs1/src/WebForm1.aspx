<%@ Page Language="C#" AutoEventWireup="false" Inherits="adnetaspcs1.WebForm1" %>
<!DOCTYPE html>
<html>
<head><title>WebForm1</title></head>
<body>
<form id="Form1" method="post" runat="server">
	<h1><asp:Label id="Label1" runat="server">Build a package</asp:Label></h1>
	<p><asp:Label id="Label2" runat="server">Files to package:</asp:Label>
	<asp:CheckBoxList id="ItemsToPackage" runat="server">
		<asp:ListItem>text1.txt</asp:ListItem>
		<asp:ListItem>text2.txt</asp:ListItem>
		<asp:ListItem>Doc1.rtf</asp:ListItem>
		<asp:ListItem>Doc2.rtf</asp:ListItem>
	</asp:CheckBoxList></p>
	<p><asp:Label id="Label3" runat="server">Package type:</asp:Label>
	<asp:DropDownList id="PackageType" runat="server">
		<asp:ListItem>Full</asp:ListItem>
		<asp:ListItem>Minimal</asp:ListItem>
	</asp:DropDownList></p>
	<p><asp:Label id="Label4" runat="server">Install path:</asp:Label>
	<asp:TextBox id="CustomPath" runat="server" /></p>
	<p><asp:Button id="Button1" runat="server" Text="Build Package" /></p>
	<p><asp:Label id="Label5" runat="server">Result:</asp:Label>
	<asp:TextBox id="ResultStatus" runat="server" Width="500" /></p>
	<p><asp:Label id="Label6" runat="server">Download:</asp:Label>
	<asp:HyperLink id="DownloadPackage" runat="server">Package</asp:HyperLink></p>
</form>
</body>
</html>
