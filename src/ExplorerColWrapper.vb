Imports CommandBar = Microsoft.Office.Core.CommandBar
Imports CommandBarButton = Microsoft.Office.Core.CommandBarButton
Imports CommandBarControl = Microsoft.Office.Core.CommandBarControl
Imports CommandBarPopup = Microsoft.Office.Core.CommandBarPopup
Imports MsoControlType = Microsoft.Office.Core.MsoControlType
Imports MsoButtonStyle = Microsoft.Office.Core.MsoButtonStyle
Imports MsoComboStyle = Microsoft.Office.Core.MsoComboStyle
Imports MsoButtonSize = Microsoft.Office.Core.MsoButtonSize
Imports MsoTextEffect = Microsoft.Office.Core.MsoTextEffect
Imports MsoTextOrientation = Microsoft.Office.Core.MsoTextOrientation
Imports MsoListType = Microsoft.Office.Core.MsoListType
Imports MsoScaleType = Microsoft.Office.Core.MsoScaleType
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.Windows.Forms

Partial Public Class ExplorerColWrapper

    ''' <summary>
    ''' ''''''''''''''''''''''Variables for all classes/functions '''''''''''''''
    ''' </summary>
    Dim progress As theProgress

    ''' <summary>
    ''' Outlook explorer window this wrapper serves. Because it is declared WithEvents, its
    ''' Activate, Close, FolderSwitch and SelectionChange events reach the handlers below. Setting
    ''' it to Nothing in the Close handler detaches those handlers again.
    ''' </summary>
    Friend WithEvents CurrentExplorer As Outlook.Explorer = Nothing


#Region "variables for toolbar arrays"



    ''' <summary>
    ''' Backing store for Key. The Close handler passes it to KillExpl so the wrapper can be removed
    ''' from the explorer list.
    ''' </summary>
    Private _intID As Integer
    Private ZalmeniaBar As CommandBar
    Private WithEvents OptionDropDown As CommandBarPopup
    Private WithEvents zalmeniaCBControl As CommandBarControl
    Private customizeBtn As CommandBarButton
    Private showAboutBtn As CommandBarButton
    ''' <summary>
    ''' Action buttons, indexed in step with ZalmeniaButtonNavigator. DisableAllActionButtons reads
    ''' the content attribute of node idx for button idx, so both must keep the same order and
    ''' count.
    ''' </summary>
    Private myActionsButtons() As CommandBarButton

    Private profileButtons() As CommandBarButton

    Private btngetaptbtn As CommandBarButton
    Private myactb() As CommandBarPopup

    '''''''''''''''''''''''''' add for application object

    Private Application As Outlook.Application = Globals.ThisAddIn.Application

    Dim strZalmenia As String = "Zalmenia Inc."

    ''' <summary>
    ''' Button definitions from the last ReadXml or CreateProfileBar call. Being Shared, every
    ''' wrapper sees the latest list. ActionButtonClick finds the clicked button's content value
    ''' here by matching its caption against each node's label attribute.
    ''' </summary>
    Private Shared ZalmeniaButtonNavigator As System.Xml.XmlNodeList
    ''' <summary>
    ''' Holds the button nodes of the profile chosen in CreateProfileBar. It is reset to Nothing at
    ''' the start of each call, so Nothing afterwards means no profile matched.
    ''' </summary>
    Private Shared ProfileButtonNavigator As System.Xml.XmlNodeList
#End Region

#Region "Delted Items Event"
    ''' <summary>
    ''' Items whose ItemAdd event may delete a newly arrived item, as controlled by the
    ''' ShouldBeDelete flag.
    ''' </summary>
    Private WithEvents DeletedItems As Outlook.Items


    ''' <summary>
    ''' Guards toolbar creation so that the Explorer setter and the Activate handler build it at
    ''' most once per wrapper. It stays False when ReadXml fails, which lets a later set or
    ''' activation try again.
    ''' </summary>
    Private flagCreated As Boolean

    Public Shared strOftPath As String

    ''' <summary>
    ''' Shared link built either directly by ActionButtonClick (for content "2") or by
    ''' CreateLinkWithAtts. CreateLinkWithAtts clears it first, so an empty value means no link
    ''' could be built.
    ''' </summary>
    Public Shared RstrLink As String
#End Region


    Public allInspHelper As New InspectorHelperClass


    Private btngetAppointment As CommandBarControl
    Private btngetAppointment2 As CommandBarControl

    Private mnupopuphand As CommandBarPopup

    Private tess As CommandBarPopup

    Private instance As ToolStripItem

    Private handler As EventHandler


    Public Event MouseHover As EventHandler


    Friend WithEvents panel1 As Panel

    Private chkattach As Boolean = False

    Private Const SW_SHOWDEFAULT As Integer = 10

    Private Sub ad()
    End Sub

#Region "Pub properties"
    ''' <summary>
    ''' Exposed as Long but stored in an Integer field, so assigning a value outside the Integer
    ''' range raises an OverflowException. The setter also copies the value into expId.
    ''' </summary>
    Public Property Key() As Long
        Get
            Return Me._intID
        End Get
        Set(ByVal Value As Long)
            Me._intID = Value
            expId = Value
        End Set
    End Property

    ''' <summary>
    ''' This property used while creating toolbar
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Explorer() As Outlook.Explorer
        Get
            Return Me.CurrentExplorer
        End Get
        Set(ByVal Value As Outlook.Explorer)
            CurrentExplorer = Value
            ' Only when flagFirst is exactly 1 does the setter count this explorer and build the
            ' toolbar; for later explorers (flagFirst > 1) that work is left to the Activate
            ' handler. expCount rises on every set in this branch, even when the toolbar already
            ' exists.
            If flagFirst = 1 Then
                expCount = expCount + 1
                If flagCreated = False Then
                    If ReadXml() Then
                        CreateToolbar()
                        flagCreated = True
                    End If
                End If
            End If
        End Set
    End Property
#End Region

    ''' <summary>
    ''' this sub is for the create toolbar when second time explorer of event is fired
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CurrentExplorer_Activate() Handles CurrentExplorer.Activate
        ' Counterpart of the Explorer setter for explorers opened later. Unlike the setter,
        ' expCount rises here only while the toolbar has not yet been built.
        If flagFirst > 1 Then
            If flagCreated = False Then
                expCount = expCount + 1
                If ReadXml() Then
                    CreateToolbar()
                    flagCreated = True
                End If
            End If
        End If
    End Sub
    Private Sub CurrentExplorer_Close() Handles CurrentExplorer.Close
        ' Errors are ignored so that a failure in RemoveToolbar still lets KillExpl run and the
        ' explorer reference be released.
        On Error Resume Next


        RemoveToolbar()
        Globals.ThisAddIn.myApplicationWrapper.allExplorerHelper.KillExpl(Me._intID, Me)


        ' Assigning Nothing to a WithEvents field unhooks all of its event handlers.
        CurrentExplorer = Nothing
    End Sub

    ''' <summary>
    ''' Returns Nothing until ReadXml or CreateProfileBar has filled the shared list.
    ''' </summary>
    Public Shared ReadOnly Property GetNodeList() As System.Xml.XmlNodeList
        Get
            Return ZalmeniaButtonNavigator
        End Get
    End Property

#Region "SHared read xml function"

    ''' <summary>
    ''' Loads the per-user configuration, chooses the button list for the saved profile, and fills
    ''' the shared URL, credential, size and socket settings. It returns True whenever the outer
    ''' block finishes, even if the inner profile read failed and only showed a message. It returns
    ''' False only after the outer catch has restored the default config.
    ''' </summary>
    Public Shared Function ReadXml() As Boolean


        Dim xmlDoc1 As New System.Xml.XmlDocument


        Try
            Dim strProfile As String
            Dim xmlProfile As System.Xml.XmlDocument
            Dim ProfileNodeNavigator As System.Xml.XmlNodeList

            ' When the per-user config is missing, the default is copied from AppPath with
            ' overwrite and a message is shown. Loading then continues with the copied file.
            If Not (System.IO.File.Exists(CUAppDATA & "\Zalmenia\zalmenia_config.xml")) Then

                My.Computer.FileSystem.CopyFile(AppPath & "zalmenia_config.xml", CUAppDATA & "\Zalmenia\zalmenia_config.xml", True)
                MsgBox("Technical problem occured. " + vbNewLine + "Outlook is closing. Please open it again.", MsgBoxStyle.Critical, "Zalmenia Inc")

            End If

            strProfile = ""
            Try
                xmlDoc1.Load(CUAppDATA & "\Zalmenia\zalmenia_config.xml")
                ProfileNodeNavigator = xmlDoc1.SelectNodes("//outlookProfiles/profile")
                xmlProfile = New System.Xml.XmlDocument
                ' Without the saved settings file, all profile nodes become the button list and
                ' the credentials are left unchanged.
                If System.IO.File.Exists(CUAppDATA & "\Zalmenia\csaddin.xml") Then
                    Try
                        xmlProfile.Load(CUAppDATA & "\Zalmenia\csaddin.xml")
                        Dim strSavedUrl As String = xmlProfile.SelectSingleNode("//URL").InnerText
                        strUrl = strSavedUrl
                        If strSavedUrl.StartsWith("http://") Then strUrl = strSavedUrl.Substring(7, strSavedUrl.Length - 7)
                        If strSavedUrl.StartsWith("https://") Then strUrl = strSavedUrl.Substring(8)
                        uname = Decrypt(xmlProfile.SelectSingleNode("//user").InnerText, "ENCRYPTION_KEY_PLACEHOLDER")
                        pkey = Decrypt(xmlProfile.SelectSingleNode("//Password").InnerText, "ENCRYPTION_KEY_PLACEHOLDER")
                        cmpcd = Decrypt(xmlProfile.SelectSingleNode("//CompanyID").InnerText, "ENCRYPTION_KEY_PLACEHOLDER")
                        ' Kept as raw text. ActionButtonClick substitutes 60, 800 and 800 when
                        ' these come back empty.
                        FrameWidth = xmlProfile.SelectSingleNode("//FrameWidth").InnerText
                        PHeight = xmlProfile.SelectSingleNode("//PopupHeight").InnerText
                        PWidth = xmlProfile.SelectSingleNode("//PopupWidth").InnerText
                    Catch ex As Exception
                        ' The error is only reported. If the file itself failed to load, the
                        ' Profile lookup below throws and ends in the catch that asks for the
                        ' profiles to be downloaded.
                        MessageBox.Show("ERROR OCCURED WHILE READING USER XML IN READXML - " & ex.Message)
                    End Try

                    ' An empty saved profile selects every profile node. Exit Try leaves this
                    ' inner Try and continues with the sec_soket and url reads.
                    If xmlProfile.SelectSingleNode("//Profile").InnerText = "" Or xmlProfile.SelectSingleNode("//Profile").InnerText = Nothing Then
                        ZalmeniaButtonNavigator = xmlDoc1.SelectNodes("//outlookProfiles/profile")
                        Exit Try
                    End If
                    strProfile = xmlProfile.SelectSingleNode("//Profile").InnerText
                    If strProfile = Nothing Or strProfile = "" Then
                        My.Computer.FileSystem.CopyFile(AppPath & "zalmenia_config.xml", CUAppDATA & "\Zalmenia\zalmenia_config.xml", True)
                    ElseIf ProfileNodeNavigator.Count > 0 Then
                        Dim i As Integer
                        ' Compares each profile's second attribute with the saved name. The loop
                        ' does not stop at a match, so the last matching profile wins; if none
                        ' match, ZalmeniaButtonNavigator keeps its earlier value.
                        For i = 0 To ProfileNodeNavigator.Count - 1
                            If ProfileNodeNavigator.Item(i).Attributes.Count > 0 Then
                                If ProfileNodeNavigator.Item(i).Attributes.Item(1).Value = strProfile Then
                                    ZalmeniaButtonNavigator = ProfileNodeNavigator.Item(i).SelectNodes("button")
                                End If
                            End If
                        Next
                    Else
                        ZalmeniaButtonNavigator = xmlDoc1.SelectNodes("//outlookProfiles/profile")

                    End If
                Else
                    ZalmeniaButtonNavigator = xmlDoc1.SelectNodes("//outlookProfiles/profile")
                End If
            Catch ex As Exception
                MessageBox.Show("Couldn't read profiles." + vbCrLf + "Please download the profiles from Options popup.")
                MsgBox("Error while reading user credentials xml: " & ex.Message & ex.StackTrace)
            End Try

            ' Read from the main config on every path. If either node is missing, the resulting
            ' exception goes to the outer catch, which restores the default config and returns
            ' False.
            sec_soket = xmlDoc1.SelectSingleNode("//sec_soket").InnerText
            strUrlFromXml = "/" & xmlDoc1.SelectSingleNode("//url").InnerText
            ' The "/" prefix means an empty url element yields exactly "/", which is replaced by
            ' the default script path.
            If strUrlFromXml Is Nothing OrElse strUrlFromXml = "/" Then strUrlFromXml = "/zalmenia/outlook/email_in.php?"

            Return True

        Catch ex As Exception
            ' Any failure in the main config overwrites the user copy with the default, so the
            ' next start reads a known file. Returning False keeps callers from building the
            ' toolbar.
            MsgBox("Exception while reading configuration xml file - " & ex.Message)
            MsgBox("DEFAULT CONFIG FILE RESTORED")
            My.Computer.FileSystem.CopyFile(AppPath & "zalmenia_config.xml", CUAppDATA & "\Zalmenia\zalmenia_config.xml", True)

            MsgBox("Exception while reading configuration xml file." & vbNewLine & "Please restart Outlook", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal)

            Return False
        Finally
            xmlDoc1 = Nothing
        End Try
    End Function
#End Region

    Private Sub showabout()
        Dim openfrm As New ZalmeniaAbout
        openfrm.ShowDialog()

    End Sub

    Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' Shows the options dialog modally. Afterwards, CFD = 1 requests a rebuild: the buttons are
    ''' removed, the XML is read again and the toolbar is created anew. CFD is reset to 0 whether or
    ''' not the rebuild succeeded.
    ''' </summary>
    Private Sub OptionButton_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Try
            Dim output As New frmOptions
            output.ShowDialog()
            output = Nothing
            If CFD = 1 Then
                If RemoveButtons() Then
                    If ReadXml() = True Then
                        CreateToolbar()
                        flagCreated = True
                    Else
                        Addtrace("Config.xml read file error thrown by wrapper.")
                    End If
                End If
                CFD = 0
            End If
        Catch ex As Exception
            Addtrace("ERROR OCCURED WHILE OptionButton_Click" & ex.Message)
        End Try
    End Sub

#Region "Action Button Click (Backend proc)"

    ''' <summary>
    ''' Start of backend process
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ActionButtonClick(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)

        ' Handles a toolbar button press. Non-delivery reports are refused and the button state is
        ' refreshed first. Content "2" opens a link straight away. Otherwise a progress dialog
        ' runs on its own thread while the mail is checked on the server; if the server replies
        ' "0", attachments, the attachment list and (for content "1") the HTML body are uploaded.
        ' The final link, extended with size and header parameters, is then handed to a cb form.
        ' The Finally block stops the progress thread and reports errors.
        Dim flagNoFolder As Boolean = False
        Dim flgAtchs As Boolean = False
        Dim chkUrlGoAhead As cb = Nothing
        Dim Eid As String = ""
        ' Runs ShowProgressBar so the modal progress dialog stays on its own thread while this
        ' thread uploads. The Finally block aborts it.
        Dim myThread As New System.Threading.Thread(AddressOf ShowProgressBar)
        Dim strAddr As String = ""

        'This whole try block is added for check the mailitem from which popup button clicked
        If CurrentExplorer.Selection.Count > 0 AndAlso CurrentExplorer.Selection.Item(1).MessageClass = "REPORT.IPM.Note.NDR" Then
            MessageBox.Show("Processing this email is not allowed. This is not standard email message.", "Zalmenia")
            Exit Sub

        Else
            Try
                ' Called directly to recompute the button state before any work starts. Any
                ' failure ends the click.
                CurrentExplorer_SelectionChange()
            Catch ex As Exception
                Addtrace("Err ExpSelChange. Details: " & ex.Message)
                Exit Sub
            End Try
        End If

        Dim address = CurrentExplorer.Selection

        ' Each pass overwrites strAddr, so only the sender of the last selected item reaches the
        ' emailid parameter. With three items selected, item 3's sender is used.
        For i As Integer = 1 To address.Count
            strAddr = address.Item(i).SenderEmailAddress
        Next
        Try
            Dim strLink As String = ""
            Dim idx As Integer
            Dim strid() As String
            ' The first node whose label equals the caption supplies the content value. With no
            ' match strLink stays "", which is not "2", so the upload path is taken.
            For idx = 0 To ZalmeniaButtonNavigator.Count - 1
                If ZalmeniaButtonNavigator.Item(idx).Attributes.GetNamedItem("label").Value = Ctrl.Caption Then
                    strLink = ZalmeniaButtonNavigator.Item(idx).Attributes.GetNamedItem("content").Value
                    Exit For
                End If
            Next

            ' Only the part before the first colon is used as the action id. A tag of "1002:x"
            ' gives strid(0) = "1002"; a tag without a colon is used whole.
            strid = Ctrl.Tag.ToString().Split(":")
            Dim flgUC As Boolean = False
            '''''''''''''''''''' Check Users/Folder''''''''''''''''''''''
            If strid(0) = "1001" OrElse strid(0) = "1002" OrElse strid(0) = "1003" OrElse strid(0) = "1004" Then
                ' The Integer 1 is converted to the string "1". Ids 1001 to 1004 therefore always
                ' take the body-upload path, and flgUC makes them send the recipients file as
                ' well.
                strLink = 1
                flgUC = True

            End If

            ' Content "2" builds its link from the sender alone and returns before any upload or
            ' progress dialog.
            If strLink = "2" Then
                If strUrl Is Nothing OrElse strUrl = "" Then
                    MessageBox.Show("Please specify the URL in option dialog.", "Zalmenia")
                    Return
                Else
                    If sec_soket = "1" Then
                        ' Credentials and the sender address are URL-encoded, while apmid and
                        ' cntFlag are appended as they are.
                        RstrLink = "https://" & strUrl & strUrlFromXml & "emode=IN&cmpcd=" & System.Net.WebUtility.UrlEncode(cmpcd) & "&uname=" & System.Net.WebUtility.UrlEncode(uname) & "&pkey=" & System.Net.WebUtility.UrlEncode(pkey) & "&apmid=" & strid(0) & "&cntFlag=" & strLink & "&emailid=" & System.Net.WebUtility.UrlEncode(strAddr)
                    Else
                        RstrLink = "http://" & strUrl & strUrlFromXml & "emode=IN&cmpcd=" & System.Net.WebUtility.UrlEncode(cmpcd) & "&uname=" & System.Net.WebUtility.UrlEncode(uname) & "&pkey=" & System.Net.WebUtility.UrlEncode(pkey) & "&apmid=" & strid(0) & "&cntFlag=" & strLink & "&emailid=" & System.Net.WebUtility.UrlEncode(strAddr)
                    End If

                    msgId = RstrLink
                    chkUrlGoAhead = New cb
                    chkUrlGoAhead.RedirectToUrl = RstrLink
                    chkUrlGoAhead.Show()
                    chkUrlGoAhead.Visible = False
                    Exit Sub
                End If
            Else
                ' The progress thread starts only on the upload path. IsBackground may be set
                ' while the thread runs; a background thread does not keep the process alive.
                myThread.Start()
                myThread.IsBackground = True
            End If

            'Getting entry id from the selected item, second half
            Eid = CurrentExplorer.Selection.Item(1).EntryID.ToString
            ' Keeps the second half of the entry ID as the mail key. Length / 2 is a Double that
            ' is rounded half-to-even when passed to Substring. A length of 48 keeps the last 24
            ' characters; a length of 5 gives 2.5, which rounds to 2, and keeps the last 3.
            Eid = Eid.Substring((Eid.Length / 2))

            Dim checkFlag As String = ""
            Dim strChkUrl As String = ""
            '''''''''''''''''Check Folder Start''''''''''''''''''''''
            Dim wb1 As New System.Net.WebClient

            Try
                ' With no server URL the user is told and the method returns. Return still runs
                ' this Finally block and the outer one, which stops the progress thread.
                If strUrl <> "" Then

                    If sec_soket = "1" Then
                        strChkUrl = "https://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & Eid & "&fileCheck=1"
                    Else
                        strChkUrl = "http://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & Eid & "&fileCheck=1"
                    End If

                    ' The POST body repeats the query parameters. The trimmed reply decides the
                    ' next step: only "0" leads to uploading the mail's content.
                    wb1.Headers.Add("Content-Type", "binary/octet-stream")
                    Dim pval1 As String
                    pval1 = "mailId=" & Eid & "&fileCheck=1"
                    Dim pBytes1() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes(pval1)
                    Dim respByt1() As Byte
                    respByt1 = wb1.UploadData(strChkUrl, "POST", pBytes1)
                    checkFlag = System.Text.ASCIIEncoding.ASCII.GetString(respByt1).Trim
                Else
                    MessageBox.Show("Please provide valid URL in the Options pop-up", "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return

                End If

            Catch ex As Exception
                ' The exception message must match this text exactly to produce the connection
                ' hint. Exit Sub below still reaches the outer Finally, which reports
                ' flagNoFolder.
                If ex.Message = "Unable to connect to the remote server" Then
                    MessageBox.Show("Please check your internet connection.", "Zalmenia")
                    Try
                        myThread.Abort()
                    Catch ex1 As Exception
                        Addtrace("Err_Abrt_Thrd: " & ex1.Message)
                    End Try
                Else
                    MessageBox.Show("Couldn't connect to Zalmenia." & vbNewLine & ex.Message)
                End If
                Addtrace("ERROR WHILE CHK_FLDR - " & ex.Message)
                Addtrace("Web Output: " & checkFlag)
                flagNoFolder = True
                Exit Sub

            Finally
                wb1.Dispose()
                wb1 = Nothing
            End Try

            ' Any reply other than "0" skips every upload and goes straight to building the link.
            If checkFlag = "0" Then

                '''''''''''''''''''''''''''''Attachments''''''''''''''''''''''''
                Dim atch As Outlook.Attachment
                Dim afilename As String = ""
                For Each atch In CurrentExplorer.Selection.Item(1).Attachments
                    chkattach = False
                    Dim atchName As String = ""
                    Try
                        ' The directory part is dropped and spaces become underscores, so "My
                        ' File.pdf" is saved as My_File.pdf in the temp subfolder. Any older copy
                        ' there is deleted first.
                        atchName = IO.Path.GetFileName(atch.FileName.Replace(" ", "_"))
                        If IO.File.Exists(tmpFldr & "\Zalmenia\" & atchName) Then
                            ' A copy that is still open in another program cannot be replaced, so
                            ' the user is asked to close it and saving is skipped.
                            If IsFileOpen(tmpFldr & "\Zalmenia\" & atchName) = True Then
                                MessageBox.Show("Please close file - """ & atch.FileName.Replace(" ", "_") & """ before proceed.", "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                GoTo after0
                            Else
                                IO.File.Delete(tmpFldr & "\Zalmenia\" & atchName)
                            End If
                        End If
                        afilename = tmpFldr & "\Zalmenia\" & atchName
                        atch.SaveAsFile(afilename)
                    Catch ex As Exception
                        chkattach = True
                        Addtrace("Error occured while saving attachment: " & atch.FileName & ex.Message)
                        Continue For
                    End Try
' A new WebClient is created for each attachment and disposed in the Finally block below.
after0:             Dim wb As New System.Net.WebClient
                    Dim outp As String = ""
                    If chkattach = False Then
                        Try
                            If afilename <> "" And IO.File.Exists(afilename) = True Then
                                checkFlag = ""
                                If strUrl <> "" Then
                                    If sec_soket = "1" Then
                                        outp = "https://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & Eid
                                    Else
                                        outp = "http://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & Eid

                                    End If

                                    wb.Headers.Add("Content-Type", "binary/octet-stream")
                                    Dim resp1 As Byte() = wb.UploadFile(outp, "POST", afilename)
                                    checkFlag = System.Text.ASCIIEncoding.ASCII.GetString(resp1).Trim

                                    ' The server is expected to answer "1"; any other reply is
                                    ' only traced and does not stop the loop.
                                    If checkFlag.Trim <> "1" Then Addtrace("Attachments not processed. Upload check: " & checkFlag)
                                Else

                                    MessageBox.Show("Please provide valid URL in the Options pop-up", "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Information)

                                    Continue For
                                End If
                            End If

                        Catch ex As Exception
                            Addtrace("ERROR OCCURED WHILE UPLOADING ATTACHMENTS - " & ex.Message)
                            Addtrace("Web Output: " & checkFlag)
                            flgAtchs = True
                        Finally
                            Try
                                ' The temp copy is removed after each attempt, whether or not the
                                ' upload succeeded.
                                If atchName <> "" AndAlso IO.File.Exists(tmpFldr & "\Zalmenia\" & atchName) Then
                                    My.Computer.FileSystem.DeleteFile(tmpFldr & "\Zalmenia\" & atchName)
                                End If
                                wb.Dispose()

                            Catch ex As Exception
                                Addtrace("Error while deleting att - " & ex.Message)
                            End Try

                        End Try

                    End If
                Next
                ''''''''''''''end attachment

                SendAttList(CurrentExplorer.Selection.Item(1), Eid)
                ' The HTML body is uploaded only for content "1", which includes the forced ids
                ' 1001 to 1004.
                If strLink = "1" Then
                    Try
                        ' CreateText replaces any earlier message.html, so the upload always
                        ' carries this mail's body. The file is deleted in the Finally block
                        ' below.
                        Using saveMsg As IO.StreamWriter = IO.File.CreateText(tmpFldr & "\Zalmenia\message.html")
                            saveMsg.WriteLine(CurrentExplorer.Selection.Item(1).HTMLBody)
                        End Using
                    Catch ex As Exception
                        MsgBox("Error occured while saving mail content. ")

                    End Try

                    Dim url As String = ""
                    Dim wb As New System.Net.WebClient
                    Try
                        If sec_soket = "1" Then
                            url = "https://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & Eid
                        Else
                            url = "http://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & Eid

                        End If

                        wb.Headers.Add("Content-Type", "binary/octet-stream")
                        Dim resp1 As Byte() = wb.UploadFile(url, "POST", tmpFldr & "\Zalmenia\message.html")
                        Dim output As String = System.Text.ASCIIEncoding.UTF8.GetString(resp1, 0, resp1.Length).Trim

                    Catch ex As Exception
                        Addtrace("ERROR OCCURED WHILE UPLOADING MAIL CONTENT : " & ex.Message)
                    Finally
                        Try
                            If IO.File.Exists(tmpFldr & "\Zalmenia\message.html") Then
                                My.Computer.FileSystem.DeleteFile(tmpFldr & "\Zalmenia\message.html")
                            End If

                            wb.Dispose()
                        Catch ex As Exception
                            Addtrace("Error while deleting msg file: " & ex.Message)
                        End Try

                    End Try

                End If
                ''''''''''''end mail content''''''''''''

            End If
            Try
                ' A link is opened only when exactly one item is selected and its message class
                ' contains IPM.Note; otherwise nothing further happens.
                If CurrentExplorer.Selection.Count = 1 AndAlso CurrentExplorer.Selection.Item(1).MessageClass.Contains("IPM.Note") Then
                    CreateLinkWithAtts(strid(0))

                    ' RstrLink comes from CreateLinkWithAtts just above. OpenBrow appends the mail
                    ' key and the content flag to it.
                    If RstrLink <> "" And RstrLink IsNot Nothing Then
                        Dim OpenBrow As String = RstrLink & "&mailId=" & Eid & "&cntFlag=" & strLink

                        If strLink = "1" Then

                            ' Empty settings fall back to defaults; for example, an empty
                            ' FrameWidth adds "&frameWidth=60".
                            If FrameWidth <> "" Then OpenBrow += "&frameWidth=" & FrameWidth Else OpenBrow += "&frameWidth=60"

                            If PHeight <> "" Then OpenBrow += "&PHeight=" & PHeight Else OpenBrow += "&PHeight=800"
                            If PWidth <> "" Then OpenBrow += "&PWidth=" & PWidth Else OpenBrow += "&PWidth=800"

                            Dim sendall As String = ""
                            Try
                                If flgUC = True Then
                                    ' Deleting first means the appends below start a fresh file.
                                    ' It receives PHP assignments for the recipients, the received
                                    ' time and the current user's address as $email_rcpts.
                                    If IO.File.Exists(tmpFldr & "\Zalmenia\mail_details.php") Then IO.File.Delete(tmpFldr & "\Zalmenia\mail_details.php")
                                    IO.File.AppendAllText(tmpFldr & "\Zalmenia\mail_details.php", "<?php " & vbCrLf)
                                    Dim recptns As String = GetRecipientsFromMail(CurrentExplorer.Selection.Item(1))
                                    If recptns <> "" Then IO.File.AppendAllText(tmpFldr & "\Zalmenia\mail_details.php", recptns)
                                    Dim mymail As String = CurrentExplorer.Session.CurrentUser.AddressEntry.Address
                                    Dim mysname As String = CurrentExplorer.Selection.Item(1).SenderName

                                    ' The sender name goes into the URL, not into the uploaded
                                    ' file.
                                    If mysname <> "" Then OpenBrow += "&email_fname=" & System.Net.WebUtility.UrlEncode(mysname)
                                    If mymail <> "" Then IO.File.AppendAllText(tmpFldr & "\Zalmenia\mail_details.php", "$email_rcpts='" & InspectorWrapper.EscapePhpLiteral(mymail) & "';")

                                    IO.File.AppendAllText(tmpFldr & "\Zalmenia\mail_details.php", vbCrLf & "?> ")
                                    Dim outp As String = ""
                                    Dim wbemails As New System.Net.WebClient
                                    Dim respEmail As String = ""
                                    Try
                                        If strUrl <> "" Then
                                            If sec_soket = "1" Then outp = "https://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & Eid Else outp = "http://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & Eid

                                            wbemails.Headers.Add("Content-Type", "binary/octet-stream")
                                            ' Uploaded to the same endpoint keyed by Eid, like the
                                            ' other files. The temp file is deleted in the Finally
                                            ' block whatever the outcome.
                                            Dim respbyte As Byte() = wbemails.UploadFile(outp, "POST", tmpFldr & "\Zalmenia\mail_details.php")
                                            respEmail = System.Text.UTF8Encoding.UTF8.GetString(respbyte, 0, respbyte.Length).Trim
                                        Else
                                            MsgBox("Please provide valid URL in the Options pop-up", MsgBoxStyle.Information, "Zalmenia")

                                        End If

                                    Catch ex As Exception
                                        MessageBox.Show("Error while sending emails to server." & vbNewLine & "Details: " & ex.Message, "Zalmenia")
                                        Addtrace("Error while sending emails addrs. Details: " & ex.Message)
                                        If respEmail <> "" Then Addtrace("WebClient Output: " & respEmail)
                                    Finally
                                        Try
                                            If IO.File.Exists(tmpFldr & "\Zalmenia\mail_details.php") Then My.Computer.FileSystem.DeleteFile(tmpFldr & "\Zalmenia\mail_details.php")
                                            wbemails.Dispose()
                                        Catch ex As Exception
                                            Addtrace("Error while deleting emails file. Details: " & ex.Message)
                                        End Try


                                    End Try
                                End If
                            Catch ex As Exception
                                MessageBox.Show("Couldn't add Cc." & vbNewLine & ex.Message, "Zalmenia")
                                Addtrace("Couldn't add Cc. Details: " & ex.Message)
                            End Try
                        End If

                        Try
                            Dim theMailItem As Outlook.MailItem = CurrentExplorer.Selection.Item(1)
                            Dim sfItem As New Redemption.SafeMailItem
                            sfItem.Item = theMailItem
                            Dim internetHeaders As String = ""
                            Try
                                ' If this read fails, internetHeaders stays empty, so no JOBID or
                                ' RECID parameters are added and the link still opens.
                                internetHeaders = sfItem.Fields(&H7D001E) 'PR_TRANSPORT_MESSAGE_HEADERS
                            Catch ex As Exception
                                MessageBox.Show("Redemption libraries might not have registered correctly." & vbNewLine & "Please try after reinstalling.", "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                Addtrace("Error while getting internet headers. Details: " & ex.Message)
                            End Try

                            If internetHeaders <> "" Then
                                ' The vbCrLf string is converted to its first character, so lines
                                ' are split at CR; the leftover LF at the start of each piece is
                                ' removed by the Trim calls below.
                                Dim headerCollection As String() = internetHeaders.Split(vbCrLf)
                                Dim header As String
                                For Each header In headerCollection
                                    If header.Contains("JOBID") OrElse header.Contains("RECID") Then
                                        ' A header line "JOBID: 42" splits into "JOBID" and " 42",
                                        ' which adds "&JBCID=42". A RECID line adds "&RECID=" in
                                        ' the same way.
                                        Dim hdrParts() As String = header.Split(":")
                                        If hdrParts(0).Trim = "JOBID" Then
                                            OpenBrow += "&JBCID=" & System.Net.WebUtility.UrlEncode(hdrParts(1).Trim)
                                        ElseIf hdrParts(0).Trim = "RECID" Then
                                            OpenBrow += "&RECID=" & System.Net.WebUtility.UrlEncode(hdrParts(1).Trim)
                                        End If
                                    End If
                                Next
                            End If
                        Catch ex As Exception
                            Addtrace("Error while accessing headers - " & ex.Message)
                        End Try

                        chkUrlGoAhead = New cb
                        chkUrlGoAhead.RedirectToUrl = OpenBrow
                        chkUrlGoAhead.Show()
                        chkUrlGoAhead.Visible = False
                    Else
                        MsgBox("Please specify the URL in option dialog.", MsgBoxStyle.Information, "Zalmenia")
                        Exit Sub
                    End If
                End If

            Catch ex As Exception
                MsgBox("Error occured while opening Browser. Please try again. " & vbNewLine & ex.Message, MsgBoxStyle.Information, "Zalmenia")
            End Try


        Catch ex As Exception
            Addtrace("Err ExplBtnClk- " & ex.Message)


        Finally

            ' Stops the progress dialog's thread if it is still running, on every exit path
            ' including the early Returns.
            Try
                If myThread.IsAlive = True Then
                    myThread.Abort()
                End If
                myThread = Nothing
            Catch ex As Exception
                Addtrace("EXPL_ERR_ABORT_THRD: " & ex.Message)
            End Try
            ' Collects the error flags into a single message. All three flags are reset
            ' afterwards, including the chkattach field, which is shared with the attachment loop.
            Dim errStr As String = ""
            If flagNoFolder = True Then errStr = errStr & "Error occured while checking for folder in server." & vbNewLine
            If chkattach = True Then errStr = errStr & "Error occured while getting attachments" & vbNewLine
            If flgAtchs = True Then errStr = errStr & "Error occured while uploading attachments." & vbNewLine
            If errStr <> "" Then MessageBox.Show(errStr, "Zalmenia")
            flagNoFolder = False
            chkattach = False
            flgAtchs = False

        End Try

    End Sub

    ''' <summary>
    ''' Builds PHP assignment lines for the upload file. To addresses come from each AddressEntry
    ''' and CC addresses from each Recipient; each group is joined with ";" and its trailing ";" is
    ''' trimmed. For example, To recipients a and b give "$email_to='a;b'; ". On an exception,
    ''' whatever was built so far is returned.
    ''' </summary>
    Private Function GetRecipientsFromMail(ByVal olMail As Outlook.MailItem) As String
        Dim ccs As String = ""
        Dim toRcpts As String = ""
        Dim dt As String = ""
        Dim tm As String = ""
        Dim myrtn As String = ""

        Try

            Dim rcpts As Outlook.Recipients = olMail.Recipients
            For i = 1 To rcpts.Count
                If rcpts.Item(i).Type = Outlook.OlMailRecipientType.olTo Then
                    toRcpts = toRcpts & rcpts.Item(i).AddressEntry.Address & ";"

                ElseIf rcpts.Item(i).Type = Outlook.OlMailRecipientType.olCC Then
                    ccs = ccs & rcpts.Item(i).Address & ";"
                End If
            Next


            If toRcpts <> "" Then
                ' Removes the final separator, so "a;b;" becomes "a;b".
                If toRcpts(toRcpts.Length - 1) = ";" Then toRcpts = toRcpts.Substring(0, toRcpts.Length - 1)
                myrtn = "$email_to='" & InspectorWrapper.EscapePhpLiteral(toRcpts) & "'; " & vbCrLf
            End If


            If ccs <> "" Then
                If ccs(ccs.Length - 1) = ";" Then ccs = ccs.Substring(0, ccs.Length - 1)
                myrtn = myrtn & "$email_cc='" & InspectorWrapper.EscapePhpLiteral(ccs) & "'; " & vbCrLf
            End If
            Dim tme As Date = olMail.ReceivedTime
            ' "D" gives the long date and "t" the short time, both in the current culture. A ";"
            ' is appended inside the quoted value.
            dt = tme.ToString("D")
            tme = olMail.ReceivedTime
            tm = tme.ToString("t")
            tm = dt & " " & tm & ";"
            myrtn = myrtn & "$email_time='" & InspectorWrapper.EscapePhpLiteral(tm) & "'; " & vbCrLf

        Catch ex As Exception
            MessageBox.Show("Couldn't get Recipients: " & ex.Message & vbCrLf & ex.StackTrace, "Zalmenia")
            Addtrace("Error in GetCcFromMail:" & ex.Message & vbCrLf & ex.StackTrace)
        End Try
        Return myrtn
    End Function


    ''' <summary>
    ''' Writes the attachment names as a PHP $atmnts value joined with "^", with spaces turned into
    ''' "_" and apostrophes into "$$$" before escaping. Names "a b.pdf" and "c's.doc" become
    ''' a_b.pdf^c$$$s.doc. With no attachments the file is empty but is still uploaded. It returns
    ''' "" if an old file cannot be deleted, and otherwise the path, even though the file is removed
    ''' after the upload.
    ''' </summary>
    Private Function SendAttList(ByVal olMail As Outlook.MailItem, ByVal theEntryId As String) As String
        Dim filetosavename As String = tmpFldr & "\Zalmenia\atmt_details.php"
        Dim strRtn As String = ""
        For Each oAttach As Outlook.Attachment In olMail.Attachments
            If strRtn = "" Then
                strRtn = "<?php" & vbCrLf & "$atmnts='" & InspectorWrapper.EscapePhpLiteral(oAttach.FileName.Replace(" ", "_").Replace("'", "$$$"))
            Else
                strRtn = strRtn & "^" & InspectorWrapper.EscapePhpLiteral(oAttach.FileName.Replace(" ", "_").Replace("'", "$$$"))

            End If
        Next
        If strRtn <> "" Then strRtn = strRtn & "';" & vbCrLf & "?>"
        Try
            If IO.File.Exists(filetosavename) Then
                IO.File.Delete(filetosavename)
            End If

        Catch ex As Exception
            MessageBox.Show("Unable to delete files from Temp. Please clean Temp Folder.", "Zalmenia")
            Return ""
        End Try

        ' The previous file was deleted above, so AppendAllText creates it holding only this list.
        IO.File.AppendAllText(filetosavename, strRtn)
        Dim url As String = ""
        Dim wb As New System.Net.WebClient
        Try
            If sec_soket = "1" Then
                url = "https://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & theEntryId
            Else
                url = "http://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & theEntryId
            End If

            wb.Headers.Add("Content-Type", "binary/octet-stream")
            Dim resp1 As Byte() = wb.UploadFile(url, "POST", filetosavename)
            Dim output As String = System.Text.ASCIIEncoding.UTF8.GetString(resp1, 0, resp1.Length).Trim

        Catch ex As Exception
            Addtrace("ERROR OCCURED WHILE UPLOADING MAIL CONTENT : " & ex.Message)
        Finally
            Try
                If IO.File.Exists(filetosavename) Then
                    My.Computer.FileSystem.DeleteFile(filetosavename)
                End If
                wb.Dispose()
            Catch ex As Exception
                Addtrace("Error while deleting file: " & ex.Message)
            End Try
        End Try
        Return filetosavename

    End Function

    ''' <summary>
    ''' Reads the subject, sender address and sender name of the first selected item and builds
    ''' RstrLink from them. Marker sequences replace certain subject characters before URL encoding;
    ''' "Q&amp;A (v2)" becomes "Q$*^A *@*v2@*@". On any failure RstrLink may stay empty, and
    ''' ActionButtonClick then asks for a URL.
    ''' </summary>
    Private Sub CreateLinkWithAtts(ByVal Ctlid As String)

        Dim mode As String = "IN"

        Dim email As String = ""

        Dim fromName As String = ""

        Try

            RstrLink = ""
            Dim mailId As String = ""
            Dim mlItm As Object

            mlItm = CurrentExplorer.Selection.Item(1)

            Dim subj As String = ""

            With CurrentExplorer.Selection.Item(1)
                subj = .Subject
                email = .SenderEmailAddress
                fromName = .SenderName

            End With

            If subj.Contains("'") Then subj = subj.Replace("'", "/@$")
            If subj.Contains("#") Then subj = subj.Replace("#", "@*$")
            If subj.Contains("(") Then subj = subj.Replace("(", "*@*")
            If subj.Contains(")") Then subj = subj.Replace(")", "@*@")
            If subj.Contains("&") Then subj = subj.Replace("&", "$*^")
            If subj.Contains("%") Then subj = subj.Replace("%", "@**$")
            If subj.Contains("+") Then subj = subj.Replace("+", "/$@")
            If subj.Contains("\") Then subj = subj.Replace("\", "$@*")
            If subj.Contains(Chr(34)) Then subj = subj.Replace(Chr(34), "$qt$")

            ' When this test fails, RstrLink stays the empty string set at the start of the
            ' method.
            If strUrl IsNot Nothing Or strUrl <> "" Then
                If sec_soket = "1" Then
                    RstrLink = "https://" & strUrl & strUrlFromXml & "emode=" & mode & "&cmpcd=" & System.Net.WebUtility.UrlEncode(cmpcd) & "&uname=" & System.Net.WebUtility.UrlEncode(uname) & "&pkey=" & System.Net.WebUtility.UrlEncode(pkey) & "&apmid=" & Ctlid & "&email=" & System.Net.WebUtility.UrlEncode(email) & "&sname=" & System.Net.WebUtility.UrlEncode(fromName) & "&subj=" & System.Net.WebUtility.UrlEncode(subj)

                Else
                    RstrLink = "http://" & strUrl & strUrlFromXml & "emode=" & mode & "&cmpcd=" & System.Net.WebUtility.UrlEncode(cmpcd) & "&uname=" & System.Net.WebUtility.UrlEncode(uname) & "&pkey=" & System.Net.WebUtility.UrlEncode(pkey) & "&apmid=" & Ctlid & "&email=" & System.Net.WebUtility.UrlEncode(email) & "&sname=" & System.Net.WebUtility.UrlEncode(fromName) & "&subj=" & System.Net.WebUtility.UrlEncode(subj)
                End If

            End If

        Catch ex As Exception

            MsgBox("Exception occurred while creating link for Zalmenia. ", MsgBoxStyle.Exclamation)
            ' The link is traced through HideKey rather than as raw text.
            Addtrace("CREATED LINK : " & InspectorWrapper.HideKey(RstrLink))
            Addtrace("Exception occurred in CreateLinkWithAtts - " & ex.Message)

        End Try
    End Sub
#End Region

#Region "Disable and Enable All Action Buttons"
    ''' <summary>
    ''' Enables every action button unconditionally. CheckXMLFileIsConfiguredOrNot calls it once all
    ''' settings are present.
    ''' </summary>
    Private Sub EnableAllActionButtons()
        If myActionsButtons IsNot Nothing Then
            For idx As Integer = 0 To myActionsButtons.GetUpperBound(0)
                myActionsButtons(idx).Enabled = True
            Next
        End If
    End Sub
    ''' <summary>
    ''' Buttons whose content is "2" stay enabled, because their click path builds a link from the
    ''' sender without uploading the item.
    ''' </summary>
    Private Sub DisableAllActionButtons()
        If myActionsButtons Is Nothing Then Exit Sub
        For idx As Integer = 0 To myActionsButtons.GetUpperBound(0)
            If ZalmeniaButtonNavigator.Item(idx).Attributes.GetNamedItem("content").Value <> "2" Then
                myActionsButtons(idx).Enabled = False
            End If
        Next


    End Sub

    ''' <summary>
    ''' Unlike DisableAllActionButtons, this also disables content "2" buttons.
    ''' </summary>
    Private Sub DisableAllActionButtonsForFolder()
        If myActionsButtons Is Nothing Then Exit Sub
        For idx As Integer = 0 To myActionsButtons.GetUpperBound(0)
            myActionsButtons(idx).Enabled = False
        Next


    End Sub

#End Region

    ''' <summary>
    ''' Treats the setup as complete only when user, password, URL and company id are all non-empty.
    ''' Only then are all buttons enabled; otherwise the non-"2" buttons are disabled.
    ''' </summary>
    Private Function CheckXMLFileIsConfiguredOrNot() As Boolean
        If uname <> "" AndAlso pkey <> "" AndAlso strUrl <> "" AndAlso cmpcd <> "" Then

        Else
            DisableAllActionButtons()
            Return False
        End If
        EnableAllActionButtons()
        Return True
    End Function

#Region "deleted items in the event of mailfolder item add"
    ''' <summary>
    ''' ShouldBeDelete acts once: it is cleared after every added item, whether that item was
    ''' deleted or not.
    ''' </summary>
    Private Sub DeletedItems_ItemAdd(ByVal Item As Object) Handles DeletedItems.ItemAdd
        If ShouldBeDelete = True Then
            Try
                Item.delete()
            Catch ex As Exception
                MsgBox("exception while deleting the item - " & Item.subject)

            End Try
        End If
        ShouldBeDelete = False
    End Sub
#End Region

#Region "Event for explorer fser"
    ''' <summary>
    ''' Buttons stay usable after a folder switch only when the folder holds exactly one item and it
    ''' is a mail note. Every other folder disables all buttons.
    ''' </summary>
    Private Sub CurrentExplorer_FolderSwitch() Handles CurrentExplorer.FolderSwitch
        If CurrentExplorer.CurrentFolder.Items.Count = 1 AndAlso CurrentExplorer.CurrentFolder.Items.Item(1).MessageClass.Contains("IPM.Note") Then
            CheckXMLFileIsConfiguredOrNot()
        Else
            DisableAllActionButtonsForFolder()
        End If

    End Sub

#End Region


#Region "CurrentExplorer Change Event"
    ''' <summary>
    ''' Exactly one selected mail note leads to the configuration check; any other selection,
    ''' including none, disables the non-"2" buttons.
    ''' </summary>
    Private Sub CurrentExplorer_SelectionChange() Handles CurrentExplorer.SelectionChange
        Try
            Dim smt As Outlook.Selection = CurrentExplorer.Selection
            If smt.Count = 1 AndAlso smt.Item(1).MessageClass.Contains("IPM.Note") Then
                CheckXMLFileIsConfiguredOrNot()
            Else
                DisableAllActionButtons()
            End If

        Catch ex As Exception
            Addtrace("Err in ExpSelChange: " & ex.Message)
        End Try
    End Sub
#End Region
#Region "progress bar stuff"
    ''' <summary>
    ''' This methid is to show the progress bar
    ''' </summary>
    ''' <remarks></remarks>
    Sub ShowProgressBar()
        ' Runs on the thread started by ActionButtonClick. ShowDialog blocks that thread until the
        ' dialog closes or the thread is aborted.
        progress = New theProgress
        progress.ShowDialog()
    End Sub

#End Region
    ''' <summary>
    ''' Switches to the named profile: the first profile whose second attribute equals the name
    ''' supplies both button lists. The name is saved to the settings file and the buttons are
    ''' generated. If the settings file or its Profile node is missing, the error message appears
    ''' after ZalmeniaButtonNavigator has already been replaced, and no buttons are generated.
    ''' </summary>
    Public Sub CreateProfileBar(ByVal profile As String)
        Dim configDoc As New System.Xml.XmlDocument
        Dim profileDoc As New System.Xml.XmlDocument
        Dim ProfileNodeNavigator As System.Xml.XmlNodeList

        ' Cleared so that, after the loop, Nothing means no profile matched.
        ProfileButtonNavigator = Nothing
        Try
            configDoc.Load(CUAppDATA & "\Zalmenia\zalmenia_config.xml")
            ProfileNodeNavigator = configDoc.SelectNodes("//outlookProfiles/profile")
            If ProfileNodeNavigator.Count > 0 Then
                Dim i As Integer
                For i = 0 To ProfileNodeNavigator.Count - 1

                    If ProfileNodeNavigator.Item(i).Attributes.Item(1).Value = profile Then
                        ZalmeniaButtonNavigator = ProfileNodeNavigator.Item(i).SelectNodes("button")
                        ProfileButtonNavigator = ProfileNodeNavigator.Item(i).SelectNodes("button")
                        Exit For
                    End If

                Next
            End If
            profileDoc.Load(CUAppDATA & "\Zalmenia\csaddin.xml")
            ' Saving the name makes the next ReadXml select the same profile.
            profileDoc.SelectSingleNode("//Profile").InnerText = profile
            profileDoc.Save(CUAppDATA & "\Zalmenia\csaddin.xml")
            profileDoc = Nothing
            configDoc = Nothing
            If ProfileButtonNavigator IsNot Nothing Then
                GenerateProfileButtons(ProfileButtonNavigator)
            Else
                MsgBox("There are no buttons for this profile", MsgBoxStyle.Information, "Zalmenia")
            End If

        Catch ex As Exception
            MessageBox.Show("Error while getting values for profile bar.")
        Finally
            profileDoc = Nothing
            configDoc = Nothing
        End Try

    End Sub
End Class
