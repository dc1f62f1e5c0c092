Imports CADNet.ADNet
Imports System.IO


''' <summary>
''' Code-behind for the page that packages chosen data files: the user ticks files, picks a package
''' type and enters a custom path, and Button1 builds the package and shows a download link to it.
''' </summary>
Public Class WebForm1
    Inherits System.Web.UI.Page
    Protected WithEvents Label6 As System.Web.UI.WebControls.Label
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents ResultStatus As System.Web.UI.WebControls.TextBox
    Protected WithEvents DownloadPackage As System.Web.UI.WebControls.HyperLink
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
    End Sub


    ''' <summary>
    ''' Builds the package as a chain of steps: zip, create script, set script values, create
    ''' package. Each step runs only while resp is still SUCCESS, so the first failure skips all
    ''' later steps and its code reaches the status box.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim adn As New CADNet.ADNet
        Dim resp As CADNet.ADNet.ADRESPONSE
        Dim lpMoreInfo As String = ""


        ' Kept disabled unless every step succeeds, so a failed run leaves no link to a missing
        ' file.
        DownloadPackage.Enabled = False
        Dim FileList As String
        ' GetTempFileName creates an empty file in the temp folder. Only its unique name is reused
        ' here, and strTempFile keeps the full path so that file can be deleted at the end.
        Dim strPackageName As String = Path.GetTempFileName()
        Dim strTempFile As String = strPackageName

        strPackageName = Path.GetFileName(strPackageName)
        ' For example, a temp name tmp1A2B.tmp becomes c:\inetpub\wwwroot\adpackages\tmp1A2B.tmp.
        ' The script, zip and exe below all share this base name.
        strPackageName = "c:\inetpub\wwwroot\adpackages\" & strPackageName

        Dim strADScriptName As String = strPackageName

        Dim strZIPName As String = strPackageName

        Dim strEXEName As String = strPackageName


        ' ChangeExtension replaces the .tmp extension, giving tmp1A2B.adx, tmp1A2B.zip and
        ' tmp1A2B.exe in the same folder.
        strADScriptName = Path.ChangeExtension(strADScriptName, ".adx")

        strZIPName = Path.ChangeExtension(strZIPName, ".zip")

        strEXEName = Path.ChangeExtension(strEXEName, ".exe")

        ' FileList is a space-separated list of paths. The separator is added only when the list
        ' is not empty, so ticking items 0 and 2 gives "...\text1.txt ...\Doc1.rtf" with no
        ' leading space. If nothing is ticked, an empty string is zipped.
        FileList = ""
        ' Indexes 0 to 3 require the list to hold at least four items; with fewer, the lookup
        ' throws.
        If ItemsToPackage.Items(0).Selected Then
            FileList = "c:\inetpub\wwwroot\datafiles\text1.txt"

        End If

        If ItemsToPackage.Items(1).Selected Then
            If (FileList.Length > 0) Then FileList = FileList & " "
            FileList = FileList & "c:\inetpub\wwwroot\datafiles\text2.txt"
        End If

        If ItemsToPackage.Items(2).Selected Then
            If (FileList.Length > 0) Then FileList = FileList & " "
            FileList = FileList & "c:\inetpub\wwwroot\datafiles\Doc1.rtf"
        End If
        If ItemsToPackage.Items(3).Selected Then
            If (FileList.Length > 0) Then FileList = FileList & " "
            FileList = FileList & "c:\inetpub\wwwroot\datafiles\Doc2.rtf"
        End If

        ' lpMoreInfo is set before each step, so on failure it names the step that failed.
        lpMoreInfo = "Nothing was zipped"
        resp = adn.ZIPByString(FileList, False, strZIPName)
        If resp = ADRESPONSE.SUCCESS Then
            lpMoreInfo = "Script Not Created"
            resp = adn.CreateADScript(strADScriptName)
        End If

        If resp = ADRESPONSE.SUCCESS Then
            lpMoreInfo = "Could Not set script Element: ADK_EXEFILENAME"
            resp = adn.SetADString(strADScriptName, ADSCRIPT.ADK_EXEFILENAME, strEXEName)
        End If

        If resp = ADRESPONSE.SUCCESS Then
            lpMoreInfo = "Could Not set script Element: ADK_ZIPFILENAME"
            resp = adn.SetADString(strADScriptName, ADSCRIPT.ADK_ZIPFILENAME, strZIPName)
        End If

        If resp = ADRESPONSE.SUCCESS Then
            lpMoreInfo = "Could Not set script Element: ADK_PKGTYPE"
            ' Index 0 selects a full package, and any other index selects a minimal one.
            If PackageType.SelectedIndex = 0 Then
                resp = adn.SetADInt(strADScriptName, ADSCRIPT.ADK_PKGTYPE, ADPKGTYPE.ADPKG_FULL)
            Else
                resp = adn.SetADInt(strADScriptName, ADSCRIPT.ADK_PKGTYPE, ADPKGTYPE.ADPKG_MIN)
            End If
        End If

        If resp = ADRESPONSE.SUCCESS Then
            lpMoreInfo = "Could Not set script Element: ADK_PROMPTFORCUSTOM"
            resp = adn.SetADInt(strADScriptName, ADSCRIPT.ADK_PROMPTFORCUSTOM, 1)
        End If

        If resp = ADRESPONSE.SUCCESS Then
            lpMoreInfo = "Could Not set script Element: ADK_CUSTOMPATH"

            ' The user's text is stored unchanged, even when it is empty.
            resp = adn.SetADString(strADScriptName, ADSCRIPT.ADK_CUSTOMPATH, CustomPath.Text)
        End If


        If resp = ADRESPONSE.SUCCESS Then
            lpMoreInfo = "Could Not set script Element: ADK_UITYPE"
            resp = adn.SetADInt(strADScriptName, ADSCRIPT.ADK_UITYPE, ADUITYPE.ADUI_CUSTOMIZE)
        End If


        '
        'You can modify files within the .exe by using Message Modifiers.
        'For More information about the default Message Modifiers
        'Please see the ADSetup (ADT.exe )Files in:
        '\Active Delivery Builder\Lib and \Active Delivery Builder\Samples
        'To learn how to use custom message modifiers please see the Overview.html file in:
        '\Active Delivery Builder\Docs
        'to copy this sample to the end user Uninstall program you must add the 
        'android2.txt modfier to the script.
        '

        If resp = ADRESPONSE.SUCCESS Then
            ' Message modifier slots are addressed as offsets from MEMODIFIER_MIN: the action at
            ' +0 and the title at +1.
            Dim ANDCMD_MEMODIFIER As Integer = ADSCRIPT.MEMODIFIER_MIN
            Const ANDTXT_MM_ACTION As Integer = 0
            Const ANDTXT_MM_TITLE As Integer = 1

            lpMoreInfo = "Could Not set script Element: MEMODIFIER_ACTION"
            resp = adn.SetADInt(strADScriptName, ANDCMD_MEMODIFIER + ANDTXT_MM_ACTION, ADMEASSIGN.MEA_UIMOD_OVERRIDE)
            ' The title is set only after the override action was accepted.
            If resp = ADRESPONSE.SUCCESS Then
                lpMoreInfo = "Could Not set script Element: MEMODIFIER_TITLE"
                resp = adn.SetADString(strADScriptName, ANDCMD_MEMODIFIER + ANDTXT_MM_TITLE, "My Custom Active Delivery Package")
            End If


        End If

        If resp = ADRESPONSE.SUCCESS Then
            ' Cleared so that a failure in this call does not show an earlier step's message.
            ' Whatever the variable holds afterward is what gets displayed.
            lpMoreInfo = ""

            resp = adn.CreateADPackageEx(strADScriptName, False, ADDLREVENT.DLR_CREATE, ADOSTYPE.AD_WIN32, ADMEPACK.ADUSE_EXTERN, lpMoreInfo)
        End If

        ' Cleanup runs whether or not the build succeeded. File.Delete does not throw for a
        ' missing file, so paths that were never created, such as the extensionless name, are
        ' harmless here.
        File.Delete(strPackageName)
        File.Delete(strZIPName)
        File.Delete(strADScriptName)
        File.Delete(strTempFile)

        If resp = ADRESPONSE.SUCCESS Then
            DownloadPackage.Enabled = True
            ' For example, /AdNetAspVb1/WebForm1.aspx is lowercased so the replace matches, then
            ' becomes /adpackages/ with tmp1A2B.exe appended.
            Dim url As String = Request.RawUrl

            url = url.ToLower()
            url = url.Replace("adnetaspvb1/webform1.aspx", "adpackages/")
            DownloadPackage.NavigateUrl = url & Path.GetFileName(strEXEName)
            ResultStatus.Text = resp.ToString()
        Else
            ' On failure the exe is removed as well, so no partial package is left behind.
            File.Delete(strEXEName)
            ' Shows the response code together with the message from the step that failed.
            ResultStatus.Text = resp.ToString() & " More Info: <" & lpMoreInfo & ">"
        End If
    End Sub


    Protected WithEvents Button1 As System.Web.UI.WebControls.Button
    Protected WithEvents Label5 As System.Web.UI.WebControls.Label
    Protected WithEvents CustomPath As System.Web.UI.WebControls.TextBox
    Protected WithEvents PackageType As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label4 As System.Web.UI.WebControls.Label
    Protected WithEvents ItemsToPackage As System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents Label3 As System.Web.UI.WebControls.Label

End Class
