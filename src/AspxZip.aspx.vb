Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class AspxZip
	Inherits System.Web.UI.Page

    Protected WithEvents lblAppName As System.Web.UI.WebControls.Label
    Protected WithEvents btnPanelHome As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnPanelZip As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnPanelUnzip As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnPanelAbout As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnPanelReg As System.Web.UI.WebControls.LinkButton
    Protected WithEvents txtExtractPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkUnzipOverwrite As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtExtractDir As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnZipFiles As System.Web.UI.WebControls.Button
    Protected WithEvents cmpCrmValidator As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents txtCfmPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents lstCmprLevel As System.Web.UI.WebControls.DropDownList
    Protected WithEvents chkZipOverwrite As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtZippedAs As System.Web.UI.WebControls.TextBox
    Protected WithEvents rfvPath As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents txtSrcDir As System.Web.UI.WebControls.TextBox
    Protected WithEvents panelHome As System.Web.UI.WebControls.Panel
    Protected WithEvents panelZip As System.Web.UI.WebControls.Panel
    Protected WithEvents panelUnzip As System.Web.UI.WebControls.Panel
    Protected WithEvents panelAbout As System.Web.UI.WebControls.Panel
    Protected WithEvents panelReg As System.Web.UI.WebControls.Panel
    Protected WithEvents cmpValidator As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents rfArchivePath As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents lblSatus As System.Web.UI.WebControls.Label
    Protected WithEvents txtArchivePath As System.Web.UI.WebControls.TextBox
    Protected WithEvents hlSite As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lblCmprsLvl As System.Web.UI.WebControls.Label
    Protected WithEvents rfExtractDir As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents btnUnzip As System.Web.UI.WebControls.Button
    Protected WithEvents hldotnez As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lblCompressStatus As System.Web.UI.WebControls.Label
    Protected WithEvents lblDecompressStatus As System.Web.UI.WebControls.Label
    Protected WithEvents rfvSaveAs As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents lblVersion As System.Web.UI.WebControls.Label

    Private WithEvents rar As RARNET.Decompressor
    Protected WithEvents lblSatus_d As System.Web.UI.WebControls.Label
	Private appVersion As String = "v1.2.09292006"
	Private m_TotalSize As Integer

	''' <summary>
	''' Runs only on the first GET. Postbacks keep the labels, links and panel visibility from view
	''' state, so the home panel and the greeting are not reset after a zip or unzip request.
	''' </summary>
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		If Not Page.IsPostBack Then
			Const appName As String = "zalremex AspxZip"
			Const accntName As String = "www.zalremex.example"

			lblAppName.Text = appName & " " & appVersion
			btnPanelZip.Enabled = True
			btnPanelUnzip.Enabled = True
			Me.HidePanels()
			Me.panelHome.Visible = True

			Const hiTxt As String = "<strong>输入你要压缩的文件夹然后点击上面的[ 压 缩 ]按钮</strong>"
			lblCompressStatus.Text = hiTxt
			hlSite.NavigateUrl = "http://" & accntName
			hlSite.Text = accntName
			hldotnez.Text = accntName
			hldotnez.NavigateUrl = "http://" & accntName
		End If
	End Sub

	''' <summary>
	''' Validates the form, resolves the source folder and archive path, and builds the archive with
	''' ZipBuilder. It then reports counts, sizes in KB, elapsed time and speed as HTML in
	''' lblCompressStatus.
	''' </summary>
	Public Sub BtnZipFiles_Click(ByVal sender As Object, ByVal e As EventArgs)
		Dim zipArchive As ZipBuilder
		Dim srcDir As String = Utility.MapPath(txtSrcDir.Text)
		Dim dirCount As Integer
		Dim timeStart As Date
		Dim timeEnd As Date
		Dim fileCount As Integer
		Dim elapsed As Integer
		Dim zipSpeed As Integer
		Dim statusTxt As String
		Dim password As String = txtPassword.Text
		Dim sizeZipped As Integer
		' The list item values must be numeric strings, because CInt converts them here, before
		' validation or the Try block.
		Dim compressLvl As Integer = CInt(lstCmprLevel.SelectedItem.Value)
		Dim totalSize As Integer

		' Validators run explicitly. If any fails, the method returns and the validators show
		' their own messages.
		Page.Validate()

		If Not Page.IsValid Then
			Exit Sub
		End If

		Dim archivePath As String = Utility.MapPath(txtZippedAs.Text)

		If Not Directory.Exists(srcDir) Then
			lblCompressStatus.Text = "错误：指定的文件夹不存在"
			Exit Sub
		End If

		' The check ignores case, so "Backup.ZIP" is kept as is and "backup" becomes "backup.zip".
		' The overwrite check below therefore tests the final name.
		If Not (archivePath.ToLower().EndsWith(".zip")) Then
			archivePath &= ".zip"
		End If

		If File.Exists(archivePath) AndAlso Not chkZipOverwrite.Checked Then
			lblCompressStatus.Text = "错误：指定的文件已经存在"
			Exit Sub
		End If

		' An empty password box is passed on as Nothing rather than as an empty string.
		If password = "" Then
			password = Nothing
		End If

		Try
			timeStart = Date.Now
			zipArchive = New ZipBuilder(archivePath, password, compressLvl, chkZipOverwrite.Checked)
			Try
				zipArchive.AddDirectory(srcDir)
			Finally
				' Closing in Finally releases the archive even when AddDirectory throws.
				' FileCount, DirectoryCount and TotalSize are read only after the close.
				zipArchive.Close()
			End Try

			timeEnd = Date.Now
			Dim fi As New IO.FileInfo(archivePath)
			sizeZipped = fi.Length
			fileCount = zipArchive.FileCount
			dirCount = zipArchive.DirectoryCount

			' CInt rounds to the nearest whole number, with ties going to even. For example, 2560
			' bytes is 2.5 KB and shows as 2, while 3584 bytes is 3.5 KB and shows as 4.
			totalSize = CInt(zipArchive.TotalSize / 1024)
			sizeZipped = CInt(sizeZipped / 1024)
			elapsed = timeEnd.Subtract(timeStart).TotalMilliseconds()
			' Math.Max keeps the divisor at least 1 ms, so a zero elapsed time cannot produce an
			' infinite Double that CInt would reject. For example, 2048 KB in 500 ms gives 2048 /
			' 500 * 1000 = 4096 KB/s.
			zipSpeed = CInt(totalSize / Math.Max(elapsed, 1) * 1000)

			statusTxt = "压缩操作成功完成。压缩数据统计：<hr width=""80%"">文件数：" + fileCount.ToString + " 个<br>文件夹数：" + dirCount.ToString + " 个<br>总文件大小：" + totalSize.ToString + " KB <br>生成压缩文件大小：" + sizeZipped.ToString + " KB <br>总执行时间：" + GetElapsedTime(elapsed) + " <br>压缩速度：" + zipSpeed.ToString + " KB/s"
		Catch ex As Exception
			statusTxt = "压缩过程中有错误发生，请参考以下错误信息：<br><hr width=""80%"" />" & ex.Message & "<br>" & ex.Source
			Dim inner As Exception = ex.InnerException
			' Walks the whole InnerException chain and appends each message and source, so the
			' root cause appears after the outer error.
			Do While Not inner Is Nothing
				statusTxt &= inner.Message & " -> " & inner.Source & "<br />"
				inner = inner.InnerException
			Loop
		Finally
			' Runs on both success and failure, so the label always receives either the statistics
			' or the error chain.
			lblCompressStatus.Text = statusTxt
		End Try
	End Sub

	''' <summary>
	''' The extension picks the decompressor: RARNET for .rar files and ZipBuilder for everything
	''' else. The uncompressed total is built up in m_TotalSize either way, and the same KB and
	''' speed arithmetic as zipping is used.
	''' </summary>
	Public Sub btnUnzip_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnUnzip.Click
		Dim fiSource As New FileInfo(Utility.MapPath(txtArchivePath.Text))

		If Not fiSource.Exists Then
			lblDecompressStatus.Text = "错误：指定的压缩文件不存在"
			Exit Sub
		End If

		Dim sizeZipped As Integer = fiSource.Length

		If Not fiSource.Exists Then
			lblDecompressStatus.Text = "错误：指定的压缩文件不存在"
			Exit Sub
		End If

		Dim diExtract As New IO.DirectoryInfo(Utility.MapPath(txtExtractDir.Text))
		' An existing target folder stops extraction unless overwrite is checked. A missing folder
		' is allowed through.
		If diExtract.Exists AndAlso Not chkUnzipOverwrite.Checked Then
			lblDecompressStatus.Text = "警告！该文件夹已经存在"
			Exit Sub
		End If

		Dim passwrd As String = txtExtractPassword.Text
		If passwrd = "" Then
			passwrd = Nothing
		End If

		Dim timeStart As Date
		Dim timeEnd As Date
		Dim statusTxt As String
		Dim elapsed As Integer
		Dim decompSpeed As Integer

		Try
			timeStart = Date.Now

			' The test ignores case, so ".RAR" also goes to RARNET, and any other extension is
			' treated as a zip archive.
			If fiSource.Name.ToLower().EndsWith(".rar") Then
				rar = New RARNET.Decompressor(fiSource.FullName, passwrd)
				' Unpacked adds each entry's unpacked size to m_TotalSize while UnPackAll runs.
				' The RAR total exists only through this handler.
				AddHandler rar.OnUnpack, AddressOf Unpacked
				rar.UnPackAll(diExtract.FullName)
			Else
				' The return value is taken as the byte total that the KB figure below is computed
				' from.
				m_TotalSize = ZipBuilder.DecompressZipFile(fiSource, diExtract, passwrd, chkUnzipOverwrite.Checked)
			End If

			timeEnd = Date.Now
			' Converts the byte total to KB in place, so after this line m_TotalSize no longer
			' holds bytes.
			m_TotalSize = CInt(m_TotalSize / 1024)
			sizeZipped = CInt(sizeZipped / 1024)
			elapsed = timeEnd.Subtract(timeStart).TotalMilliseconds()
			decompSpeed = CInt(m_TotalSize / Math.Max(elapsed, 1) * 1000)

			statusTxt = "解压操作完成。解压统计：<hr width=""80%"" />压缩文件：" + fiSource.FullName + "<br>解压路径：" + diExtract.FullName + " <br>压缩文件大小：" + sizeZipped.ToString + " KB <br>解压后文件总大小：" + m_TotalSize.ToString + " KB <br>总执行时间：" + GetElapsedTime(elapsed) + " <br>解压速度：" + decompSpeed.ToString + " KB/s"
		Catch ex As Exception
			statusTxt = "解压过程中有错误发生。请参考下面的错误信息。<br><hr width=""80%"" />" & ex.Message & "<br>" & ex.Source
		End Try

		lblDecompressStatus.Text = statusTxt
	End Sub

	''' <summary>
	''' Called once per extracted entry through the OnUnpack event. It sums uncompressed sizes in
	''' bytes.
	''' </summary>
	Private Sub Unpacked(ByVal entry As RARNET.Decompressor.RAREntry)
		m_TotalSize += entry.UnpSize
	End Sub

	''' <summary>
	''' Picks a unit by size. Up to 9999 ms stays in milliseconds, and above that the value becomes
	''' seconds. Above 599 seconds it becomes minutes. For example, 12345 ms gives "12 秒钟", and
	''' 700000 ms gives 700 s and then "12 分钟".
	''' </summary>
	Private Function GetElapsedTime(ByVal mss As Integer) As String
		Dim metric As String = " 毫秒"

		If mss > 9999 Then
			mss = CInt(mss / 1000)
			metric = " 秒钟"
			If mss > 599 Then
				mss = CInt(mss / 60)
				metric = " 分钟"
			End If
		End If

		Return mss.ToString & metric
	End Function

	''' <summary>
	''' Called before any panel is shown, so that at most one panel is visible at a time.
	''' </summary>
	Private Sub HidePanels()
		Me.panelHome.Visible = False
		Me.panelZip.Visible = False
		Me.panelUnzip.Visible = False
		Me.panelAbout.Visible = False
		Me.panelReg.Visible = False
	End Sub

	''' <summary>
	''' Resets every link button to the unselected colours, then inverts the colours on the clicked
	''' one. The clicked button's ID picks the single panel to show.
	''' </summary>
	Public Sub ChangePanel(ByVal sender As Object, ByVal e As EventArgs) Handles btnPanelHome.Click, btnPanelUnzip.Click, btnPanelAbout.Click, btnPanelReg.Click
		Me.HidePanels()
		Dim ltBgColor As Drawing.Color = Drawing.Color.FromKnownColor(Drawing.KnownColor.Blue)
		Dim dkBgColor As Drawing.Color = Drawing.Color.FromKnownColor(Drawing.KnownColor.White)
		Dim forColor As Drawing.Color = Drawing.Color.FromKnownColor(Drawing.KnownColor.Black)
		btnPanelZip.BackColor = dkBgColor
		btnPanelZip.ForeColor = ltBgColor
		btnPanelZip.BorderColor = dkBgColor
		btnPanelUnzip.BackColor = dkBgColor
		btnPanelUnzip.ForeColor = ltBgColor
		btnPanelUnzip.BorderColor = dkBgColor
		btnPanelAbout.BackColor = dkBgColor
		btnPanelAbout.ForeColor = ltBgColor
		btnPanelAbout.BorderColor = dkBgColor
		btnPanelReg.BackColor = dkBgColor
		btnPanelReg.ForeColor = ltBgColor
		btnPanelReg.BorderColor = dkBgColor
		btnPanelHome.BackColor = dkBgColor
		btnPanelHome.ForeColor = ltBgColor
		btnPanelHome.BorderColor = dkBgColor
		' The sender must be a LinkButton, or CType throws.
		Dim linkClicked As LinkButton = CType(sender, LinkButton)
		linkClicked.BackColor = ltBgColor
		linkClicked.ForeColor = dkBgColor

		' IDs must match exactly. An ID with no case leaves every panel hidden, because there is
		' no Case Else.
		Select Case linkClicked.ID
			Case "btnPanelZip"
				Me.panelZip.Visible = True
				' Resets the zip and unzip labels to their prompts, so stale results from an
				' earlier request are not shown when the panel is reopened.
				lblCompressStatus.Text = "<strong>输入你要压缩的文件夹然后点击上面的[ 压 缩 ]按钮</strong>"
			Case "btnPanelUnzip"
				Me.panelUnzip.Visible = True
				lblDecompressStatus.Text = "<strong>输入你要解压的压缩文件路径然后按上面的[ 解 压 ]按钮</strong>"
			Case "btnPanelAbout"
				Me.panelAbout.Visible = True
				lblVersion.Text = appVersion
			Case "btnPanelReg"
				Me.panelReg.Visible = True
			Case "btnPanelHome"
				Me.panelHome.Visible = True
		End Select
	End Sub

	Private Sub InitializeComponent()

    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' PreRender runs after the click handlers, so each status caption appears only when that
        ' handler, Page_Load or ChangePanel left text in its label.
        lblSatus.Visible = (lblCompressStatus.Text.Length > 0)
        lblSatus_d.Visible = (lblDecompressStatus.Text.Length > 0)

        Dim script As String = "<script src=""http://www.google-analytics.com/urchin.js"" type=""text/javascript""></script><script type=""text/javascript"">_uacct = ""UA-XXXXXXX-X"";urchinTracker();</script>"
        Dim cntrl As LiteralControl = New LiteralControl(script)
        ' The tracking script is added as the last page control on every request, including
        ' postbacks.
        Me.Controls.Add(cntrl)
    End Sub
End Class
