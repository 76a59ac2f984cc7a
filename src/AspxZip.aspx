<%@ Page AutoEventWireup="false" Inherits="zalremex.AspxZip" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title>zalremex AspxZip</title>
</head>
<body>
<form id="frmMain" runat="server">
    <h1><asp:Label ID="lblAppName" runat="server" /></h1>
    <p>
        <asp:LinkButton ID="btnPanelHome" runat="server" Text="首页" CausesValidation="false" />
        <asp:LinkButton ID="btnPanelZip" runat="server" Text="压缩" CausesValidation="false" OnClick="ChangePanel" />
        <asp:LinkButton ID="btnPanelUnzip" runat="server" Text="解压" CausesValidation="false" />
        <asp:LinkButton ID="btnPanelAbout" runat="server" Text="关于" CausesValidation="false" />
        <asp:LinkButton ID="btnPanelReg" runat="server" Text="注册" CausesValidation="false" />
    </p>

    <asp:Panel ID="panelHome" runat="server">
        <h2>首页</h2>
        <p>在服务器上把文件夹压缩成 .zip 文件，或把 .zip、.rar 文件解压到文件夹。</p>
        <asp:HyperLink ID="hlSite" runat="server" />
    </asp:Panel>

    <asp:Panel ID="panelZip" runat="server">
        <h2>压缩文件夹</h2>
        <p>要压缩的文件夹：<asp:TextBox ID="txtSrcDir" runat="server" />
            <asp:RequiredFieldValidator ID="rfvPath" runat="server" ControlToValidate="txtSrcDir" ErrorMessage="请输入要压缩的文件夹" /></p>
        <p>压缩文件保存为：<asp:TextBox ID="txtZippedAs" runat="server" />
            <asp:RequiredFieldValidator ID="rfvSaveAs" runat="server" ControlToValidate="txtZippedAs" ErrorMessage="请输入压缩文件的路径" /></p>
        <p><asp:CheckBox ID="chkZipOverwrite" runat="server" Text="覆盖已有的文件" /></p>
        <p><asp:Label ID="lblCmprsLvl" runat="server" Text="压缩级别：" />
            <asp:DropDownList ID="lstCmprLevel" runat="server">
                <asp:ListItem>0</asp:ListItem><asp:ListItem>1</asp:ListItem><asp:ListItem>2</asp:ListItem>
                <asp:ListItem>3</asp:ListItem><asp:ListItem>4</asp:ListItem><asp:ListItem Selected="True">5</asp:ListItem>
                <asp:ListItem>6</asp:ListItem><asp:ListItem>7</asp:ListItem><asp:ListItem>8</asp:ListItem>
                <asp:ListItem>9</asp:ListItem>
            </asp:DropDownList></p>
        <p>密码：<asp:TextBox ID="txtPassword" runat="server" TextMode="Password" /></p>
        <p>确认密码：<asp:TextBox ID="txtCfmPassword" runat="server" TextMode="Password" />
            <asp:CompareValidator ID="cmpCrmValidator" runat="server" ControlToValidate="txtCfmPassword" ControlToCompare="txtPassword" ErrorMessage="两次输入的密码不一致" /></p>
        <p><asp:Button ID="btnZipFiles" runat="server" Text="压 缩" OnClick="BtnZipFiles_Click" /></p>
        <p><asp:Label ID="lblSatus" runat="server" Text="压缩状态：" />
            <asp:Label ID="lblCompressStatus" runat="server" /></p>
    </asp:Panel>

    <asp:Panel ID="panelUnzip" runat="server">
        <h2>解压文件</h2>
        <p>压缩文件（.zip 或 .rar）：<asp:TextBox ID="txtArchivePath" runat="server" />
            <asp:RequiredFieldValidator ID="rfArchivePath" runat="server" ControlToValidate="txtArchivePath" ErrorMessage="请输入压缩文件的路径" /></p>
        <p>解压到文件夹：<asp:TextBox ID="txtExtractDir" runat="server" />
            <asp:RequiredFieldValidator ID="rfExtractDir" runat="server" ControlToValidate="txtExtractDir" ErrorMessage="请输入解压的文件夹" /></p>
        <p><asp:CheckBox ID="chkUnzipOverwrite" runat="server" Text="覆盖已有的文件夹" /></p>
        <p>密码：<asp:TextBox ID="txtExtractPassword" runat="server" TextMode="Password" /></p>
        <p><asp:Button ID="btnUnzip" runat="server" Text="解 压" /></p>
        <p><asp:Label ID="lblSatus_d" runat="server" Text="解压状态：" />
            <asp:Label ID="lblDecompressStatus" runat="server" /></p>
    </asp:Panel>

    <asp:Panel ID="panelAbout" runat="server">
        <h2>关于</h2>
        <p>版本：<asp:Label ID="lblVersion" runat="server" /></p>
        <asp:HyperLink ID="hldotnez" runat="server" />
    </asp:Panel>

    <asp:Panel ID="panelReg" runat="server">
        <h2>注册</h2>
    </asp:Panel>

</form>
</body>
</html>
