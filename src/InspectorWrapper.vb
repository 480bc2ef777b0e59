Imports System.Text
Imports System.Xml
Imports System.IO
Imports System.Net
Imports System.Threading
Imports Outlook = Microsoft.Office.Interop.Outlook


Partial Public Class InspectorWrapper

    ''' <summary>
    ''' Both are WithEvents, so the Handles clauses below bind to each one when it is assigned. The
    ''' constructor starts them as Nothing, and the MailItem and Inspector setters fill them in.
    ''' </summary>
    Private WithEvents CurrentInsp As Microsoft.Office.Interop.Outlook.Inspector = Nothing
    Private WithEvents CurrentMail As Microsoft.Office.Interop.Outlook.MailItem = Nothing

    ''' <summary>
    ''' Backing store for Key. Key is declared Long but this field is Integer, so any value assigned
    ''' to Key must fit the Integer range. CurrentInsp_Close passes it to KillInsp.
    ''' </summary>
    Dim _intID As Integer
    Dim ZalmeniaBar As Microsoft.Office.Core.CommandBar
    Dim strZalmenia As String = "Zalmenia Inc."
    Dim myActionsButtonsRead() As Microsoft.Office.Core.CommandBarButton
    ''' <summary>
    ''' Shared by every wrapper. It holds the button nodes of the active profile. ReadXml and
    ''' CreateProfileBar write it, and ActionButtonClickIns reads it to map a clicked caption to the
    ''' button's content attribute.
    ''' </summary>
    Shared ZalmeniaButtonNavigator As XmlNodeList
    ''' <summary>
    ''' Holds the button nodes of the profile picked through CreateProfileBar. That method resets it
    ''' to Nothing at its start, so a failed lookup leaves it Nothing.
    ''' </summary>
    Shared ProfileButtonNavigator As XmlNodeList
    Private WithEvents OpenedMailItem As Microsoft.Office.Interop.Outlook.MailItem
    Dim strLink As String
    ''' <summary>
    ''' Link for incoming-mail actions. It is rebuilt by CreateRecievedstrLink, by
    ''' CreateLinkWithAtts and by the cntFlag "2" branch of ActionButtonClickIns. Each of these
    ''' clears or overwrites it before use.
    ''' </summary>
    Dim RstrLink As String
    Private WithEvents OptionDropDown As Microsoft.Office.Core.CommandBarPopup
    Private WithEvents zalmeniaCBControl As Microsoft.Office.Core.CommandBarControl
    Dim customizeBtn As Microsoft.Office.Core.CommandBarButton
    Dim showAboutBtn As Microsoft.Office.Core.CommandBarButton
    Dim myActionsButtons() As Microsoft.Office.Core.CommandBarButton
    Dim profileButtons() As Microsoft.Office.Core.CommandBarButton
    ''' <summary>
    ''' Read from Globals.ThisAddIn when the wrapper is constructed, so the add-in must already be
    ''' started by then.
    ''' </summary>
    Dim Application As Microsoft.Office.Interop.Outlook.Application = Globals.ThisAddIn.Application
    Dim flagCreated As Boolean
    ''' <summary>
    ''' One-shot value that CreatestrLink reads and then clears. When it is empty, the link carries
    ''' an empty apmid.
    ''' </summary>
    Dim apmid1 As String = ""
    ''' <summary>
    ''' ShowProgressBar replaces this instance with a new one before showing a dialog.
    ''' </summary>
    Dim progress As theProgress = New theProgress()
    ''' <summary>
    ''' Records whether saving an attachment failed in ActionButtonClickIns. It is reset before each
    ''' attachment and again in that method's Finally.
    ''' </summary>
    Dim chkattach As Boolean = False

    Public Sub New()
        CurrentInsp = Nothing
        CurrentMail = Nothing
    End Sub

    ''' <summary>
    ''' Identifies this wrapper in the call that CurrentInsp_Close makes to KillInsp.
    ''' </summary>
    Public Property Key() As Long
        Get
            Return _intID
        End Get
        Set(ByVal Value As Long)
            _intID = Value
        End Set
    End Property

    Public Property Inspector() As Microsoft.Office.Interop.Outlook.Inspector
        Get
            Return CurrentInsp
        End Get
        Set(ByVal Value As Microsoft.Office.Interop.Outlook.Inspector)
            ' MailItem must be assigned before this setter runs, because the setter builds the
            ' toolbar from CurrentMail.GetInspector rather than from the value passed in. Each
            ' assignment increments the shared expCount and builds a toolbar.
            CurrentInsp = Value
            expCount = expCount + 1
            CreateToolbarForReadMail(CurrentMail.GetInspector)
        End Set
    End Property

    Public WriteOnly Property MailItem() As Microsoft.Office.Interop.Outlook.MailItem
        Set(ByVal Value As Microsoft.Office.Interop.Outlook.MailItem)
            CurrentMail = Value
        End Set
    End Property

    Private Sub CurrentInsp_Activate() Handles CurrentInsp.Activate

    End Sub

    'CurrentInsp_Close - Remove Office Toolbar:
    Private Sub CurrentInsp_Close() Handles CurrentInsp.Close
        ' Resume Next lets each cleanup step run even if removing the toolbar fails, so the mail
        ' reference is still released and KillInsp is still called.
        On Error Resume Next
        RemoveToolbar()
        If Not CurrentMail Is Nothing Then
            CurrentMail = Nothing
        End If

        ' The last step of closing. By now the toolbar and the mail reference are released, and
        ' this wrapper passes its key and itself to the helper's KillInsp.
        Globals.ThisAddIn.myApplicationWrapper.allExplorerHelper.allInspHelper.KillInsp(_intID, Me)

    End Sub

    Private Sub showabout()
        Dim frmAbt As New ZalmeniaAbout()
        frmAbt.ShowDialog()
    End Sub

    ''' <summary>
    ''' Finds the named profile in the config, matching on the second attribute of each profile
    ''' element; the first match wins. It then points both shared button lists at that profile's
    ''' buttons, saves the choice to the user file and builds the buttons. If nothing matches,
    ''' ProfileButtonNavigator stays Nothing and a message is shown. ZalmeniaButtonNavigator then
    ''' keeps the previous profile's buttons.
    ''' </summary>
    Public Sub CreateProfileBar(ByVal profile As String)
        Dim configDoc As XmlDocument = New XmlDocument
        Dim profileDoc As XmlDocument = New XmlDocument
        ProfileButtonNavigator = Nothing
        Try
            Dim pNodeList As XmlNodeList
            Dim i As Integer

            ' A missing or unreadable config file throws here and is reported by the Catch. No
            ' buttons are generated in that case.
            configDoc.Load(CUAppDATA + "\Zalmenia\zalmenia_config.xml")
            pNodeList = configDoc.SelectNodes("//outlookProfiles/profile")
            If pNodeList.Count > 0 Then
                For i = 0 To pNodeList.Count - 1
                    If pNodeList(i).Attributes.Item(1).Value = profile Then 'this is where getting profile names
                        ZalmeniaButtonNavigator = pNodeList(i).SelectNodes("button")
                        ProfileButtonNavigator = pNodeList(i).SelectNodes("button")
                        Exit For
                    End If
                Next
            End If

            ' The chosen profile is written into the Profile node, so ReadXml selects the same
            ' button set on its next run. A missing Profile node throws into the Catch.
            profileDoc.Load(CUAppDATA + "\Zalmenia\csaddin.xml")
            profileDoc.SelectSingleNode("//Profile").InnerText = profile
            profileDoc.Save(CUAppDATA + "\Zalmenia\csaddin.xml")

            profileDoc = Nothing
            configDoc = Nothing

            If Not ProfileButtonNavigator Is Nothing Then
                GenerateProfileButtons(ProfileButtonNavigator)
            Else
                MsgBox("There are no buttons for this profile", MsgBoxStyle.Information, "Zalmenia")
            End If

        Catch ex As Exception
            MessageBox.Show("Error while getting values for profile bar." & vbNewLine & ex.Message, "Zalmenia")
        Finally
            profileDoc = Nothing
            configDoc = Nothing
        End Try

    End Sub
    Public Function CheckDir(ByVal FolderName As String, ByVal thePath As String) As Integer
        Dim request As FtpWebRequest
        Dim response As FtpWebResponse
        Dim reader As StreamReader
        Dim line As String
        Dim responseStream As Stream
        Dim strFTP1 As String
        strFTP1 = "ftp://" & strUrl & thePath & FolderName

        Try
            'Open directory listing over FTP
            request = WebRequest.Create(New Uri(strFTP1))
            request.Method = WebRequestMethods.Ftp.ListDirectory
            ' The request uses passive mode, no proxy and no kept-alive connection. Credentials
            ' come from the shared userName and paswd.
            request.KeepAlive = False
            request.Proxy = Nothing
            request.UsePassive = True
            request.Credentials = New NetworkCredential(userName, paswd)

            response = request.GetResponse()
            responseStream = response.GetResponseStream()
            reader = New StreamReader(responseStream, Encoding.Default)
            line = reader.ReadToEnd
            reader.Close()
            response.Close()

            If line Is Nothing Or line = "" Then
                Return 0
            Else
                Return 1
            End If

        Catch ex As Exception
            MessageBox.Show("Could not process(CD) mail message/attachment(s)." & vbNewLine & ex.Message)
            Addtrace("Error while Checking Dir. Details: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Builds RstrLink for an incoming message from the active inspector's item: subject, sender
    ''' address and name, and attachment names. No scheme is prefixed, so the link starts directly
    ''' with strUrl. Failures show a message and trace the inputs, with the password masked by
    ''' HideKey.
    ''' </summary>
    Private Sub CreateRecievedstrLink(ByVal Ctlid As String)
        Dim apmid As String
        Dim atmnts As String = ""
        Dim emode As String
        Dim email As String
        Dim sname As String
        Dim subj As String
        Dim Attmnts As Outlook.Attachment
        Try
            emode = "IN"
            apmid = Ctlid

            With Globals.ThisAddIn.Application.ActiveInspector().CurrentItem
                subj = .Subject ' get subject
                email = .SenderEmailAddress 'get sender email
                sname = .SenderName
            End With
            ' Apostrophes in the subject become \' before URL encoding; for example, Bob's becomes
            ' Bob\'s.
            If subj.Contains("'") Then
                subj = subj.Replace("'", "\'")
            End If
            ' Attachment names are joined with ^, and spaces in them become underscores. For
            ' example, "a b.pdf" and "c.doc" give a_b.pdf^c.doc. With no attachments, atmnts stays
            ' empty.
            For Each Attmnts In Globals.ThisAddIn.Application.ActiveInspector().CurrentItem.Attachments
                If atmnts = "" Then
                    atmnts = Attmnts.FileName.Replace(" ", "_")
                Else
                    atmnts = atmnts + "^" + Attmnts.FileName.Replace(" ", "_")
                End If

            Next

            ' ReadXml normally sets strUrlFromXml. This default applies when it is still Nothing.
            If strUrlFromXml Is Nothing Then 'previously retrieved url value from config xml file
                strUrlFromXml = "/zalmenia/outlook/email_in.php?"
            End If
            RstrLink = strUrl + strUrlFromXml & "emode=" & emode & "&cmpcd=" + WebUtility.UrlEncode(cmpcd) & "&uname=" + WebUtility.UrlEncode(uname) & "&pkey=" + WebUtility.UrlEncode(pkey) & "&apmid=" & apmid & "&email=" & WebUtility.UrlEncode(email) & "&sname=" & WebUtility.UrlEncode(sname) & "&subj=" & WebUtility.UrlEncode(subj) & "&atmnts=" & WebUtility.UrlEncode(atmnts)

        Catch ex As Exception
            MessageBox.Show("Error occurred while building link.", "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Addtrace("Exception occurred while CreateRecievedstrLink - " & ex.Message)
            Addtrace("strUrl :- " & strUrl)
            Addtrace("uname :- " & uname)
            Addtrace("pkey :- " & HideKey(pkey))
            Addtrace("cmpcd :- " & cmpcd)
            Addtrace("atmnts :- " & atmnts)
            Addtrace("strLink :- " & HideKey(RstrLink))
        End Try
    End Sub
    ''' <summary>
    ''' Builds strLink for outgoing mail, using the address from getAddress and the name from
    ''' G_F_GetCurrentUser. The attachment names are only traced and are not added to the link. If
    ''' strUrl is empty, strLink keeps its previous value. apmid1 is cleared at the end, so the next
    ''' call does not reuse it.
    ''' </summary>
    Private Sub CreatestrLink()
        Dim apmid As String
        Dim atmnts As String = ""
        Dim emode As String
        Dim email As String
        Dim sname As String
        Dim Attmnts As Outlook.Attachment
        Try
            emode = "OUT"
            Addtrace("emode :- " & emode)
            If apmid1 <> "" Then
                apmid = apmid1
            Else
                apmid = ""
            End If

            email = getAddress()
            sname = G_F_GetCurrentUser()

            For Each Attmnts In Globals.ThisAddIn.Application.ActiveInspector().CurrentItem.Attachments
                Addtrace("Attachment is - " & Attmnts.FileName.Replace(" ", "_"))
                If atmnts = "" Then
                    atmnts = Attmnts.FileName.Replace(" ", "_")
                Else
                    atmnts = atmnts + "^" + Attmnts.FileName.Replace(" ", "_")
                End If

            Next

            ' And evaluates both sides; VB compares Nothing with "" as equal, so no exception
            ' occurs when strUrl is Nothing.
            If Not strUrl Is Nothing And strUrl <> "" Then
                strLink = strUrl + strUrlFromXml & "emode=" & emode & "&cmpcd=" + WebUtility.UrlEncode(cmpcd) & "&uname=" + WebUtility.UrlEncode(uname) & "&pkey=" + WebUtility.UrlEncode(pkey) & "&apmid=" & apmid & "&email=" & WebUtility.UrlEncode(email) & "&sname=" & WebUtility.UrlEncode(sname)
            End If
            Addtrace("strLink :- " & HideKey(strLink))
            apmid1 = ""

        Catch ex As Exception
            MessageBox.Show("Error occurred while building link.", "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Addtrace("Exception occurred while CreatestrLink - " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Shows the options dialog modally. If the shared CFD flag is 1 afterwards, it removes the
    ''' toolbar, rereads the config and rebuilds the toolbar, in that order. It then sets CFD back
    ''' to 0 so the rebuild happens once. If ReadXml fails, the toolbar stays removed and the
    ''' failure is only traced.
    ''' </summary>
    Private Sub OptionButton_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)

        Try
            Dim frmOption As frmOptions = New frmOptions()
            frmOption.ShowDialog()
            frmOption = Nothing

            If CFD = 1 Then
                If JustRemoveToolbar() Then
                    If ReadXml() Then
                        CreateToolbarForReadMail(CurrentInsp)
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
    ''' <summary>
    ''' Loads zalmenia_config.xml and the user file csaddin.xml into shared state: server host,
    ''' decrypted credentials, popup sizes, the active button list, the secure flag, the page path
    ''' and the compose button name. It returns True on success. If the config file is missing, it
    ''' restores the default copy and quits Outlook. Any other failure reading the required config
    ''' nodes restores the default copy and returns False.
    ''' </summary>
    Public Shared Function ReadXml() As Boolean
        Dim cDoc As XmlDocument = New XmlDocument
        Try
            If Not File.Exists(CUAppDATA + "\Zalmenia\zalmenia_config.xml") Then
                My.Computer.FileSystem.CopyFile(AppPath & "zalmenia_config.xml", CUAppDATA + "\Zalmenia\zalmenia_config.xml", True)
                MsgBox("Technical problem occured. " & vbNewLine & "Outlook is closing. Please open it again.", MsgBoxStyle.Critical, "Zalmenia Inc")
                CType(Globals.ThisAddIn.Application, Outlook._Application).Quit()
                ' Exit Function leaves the Boolean default, False, as the result; Outlook has
                ' already been asked to quit.
                Exit Function
            End If

            Dim nodelist As XmlNodeList
            Dim profileName As String = ""

            Try
                cDoc.Load(CUAppDATA + "\Zalmenia\zalmenia_config.xml")
                nodelist = cDoc.SelectNodes("//outlookProfiles/profile")

                Dim XmlDoc As XmlDocument = New XmlDocument

                ' Without a user file, every profile element becomes the button list and no
                ' credentials are loaded.
                If File.Exists(CUAppDATA + "\Zalmenia\csaddin.xml") Then
                    Try
                        Dim strSavedUrl As String

                        XmlDoc.Load(CUAppDATA + "\Zalmenia\csaddin.xml")

                        strSavedUrl = XmlDoc.SelectSingleNode("//URL").InnerText
                        strUrl = strSavedUrl

                        If strSavedUrl.StartsWith("http://") Then
                            strUrl = strSavedUrl.Substring(7, strSavedUrl.Length - 7)
                        ElseIf strSavedUrl.StartsWith("https://") Then
                            strUrl = strSavedUrl.Substring(8)
                        End If

                        ' Credentials are stored encrypted and decrypted here with a fixed key. A
                        ' missing node throws into the nearest Catch. Later fields are then left
                        ' unset, but the profile logic below still runs.
                        uname = Decrypt(XmlDoc.SelectSingleNode("//user").InnerText, "ENCRYPTION_KEY_PLACEHOLDER")
                        pkey = Decrypt(XmlDoc.SelectSingleNode("//Password").InnerText, "ENCRYPTION_KEY_PLACEHOLDER")
                        cmpcd = Decrypt(XmlDoc.SelectSingleNode("//CompanyID").InnerText, "ENCRYPTION_KEY_PLACEHOLDER")
                        FrameWidth = XmlDoc.SelectSingleNode("//FrameWidth").InnerText
                        PHeight = XmlDoc.SelectSingleNode("//PopupHeight").InnerText
                        PWidth = XmlDoc.SelectSingleNode("//PopupWidth").InnerText
                    Catch ex As Exception
                        Addtrace("ERROR OCCURED WHILE READING USER XML IN READXML - " + ex.Message)
                    End Try
                    ' When no profile is saved, every profile element becomes the button list.
                    ' Exit Try leaves only the inner Try, so the shared settings further down are
                    ' still read.
                    If XmlDoc.SelectSingleNode("//Profile").InnerText = "" Or XmlDoc.SelectSingleNode("//Profile").InnerText = Nothing Then
                        ZalmeniaButtonNavigator = cDoc.SelectNodes("//outlookProfiles/profile")
                        Exit Try
                    Else
                        profileName = XmlDoc.SelectSingleNode("//Profile").InnerText
                        If profileName = Nothing Or profileName = "" Then
                            My.Computer.FileSystem.CopyFile(AppPath & "zalmenia_config.xml", CUAppDATA + "\Zalmenia\zalmenia_config.xml", True)
                        Else
                            If nodelist.Count > 0 Then
                                Dim i As Integer
                                ' There is no Exit For, so if several profiles share the name, the
                                ' last match wins; CreateProfileBar takes the first. With no
                                ' match, ZalmeniaButtonNavigator keeps its previous value.
                                For i = 0 To nodelist.Count - 1
                                    If nodelist(i).Attributes.Count > 0 Then
                                        If nodelist(i).Attributes.Item(1).Value = profileName Then 'this is where getting profile names
                                            ZalmeniaButtonNavigator = nodelist(i).SelectNodes("button")
                                        End If
                                    End If
                                Next
                            Else
                                ZalmeniaButtonNavigator = cDoc.SelectNodes("//outlookProfiles/profile")
                            End If
                        End If
                    End If
                Else
                    ZalmeniaButtonNavigator = cDoc.SelectNodes("//outlookProfiles/profile")

                End If
            Catch ex As Exception
                MessageBox.Show("Couldn't read profiles." + vbNewLine + "Please download the profiles from Options popup.")
                Addtrace("Error while reading user credentials xml: " & ex.Message & ex.StackTrace)
            End Try
            ' These nodes are required. A missing one throws NullReferenceException into the outer
            ' Catch, which restores the default config and returns False.
            sec_soket = cDoc.SelectSingleNode("//sec_soket").InnerText

            ' A leading slash is added to the config's page path. An empty url node yields just
            ' "/", which falls back to the default page.
            strUrlFromXml = "/" & cDoc.SelectSingleNode("//url").InnerText
            If strUrlFromXml Is Nothing OrElse strUrlFromXml = "/" Then
                strUrlFromXml = "/zalmenia/outlook/email_in.php?"
            End If
            strComposeZalmeniaName = cDoc.SelectSingleNode("//ComposeButton").InnerText
            Return True
        Catch ex As Exception
            Addtrace("Exception while reading configuration xml file - " + ex.Message)
            MessageBox.Show("Exception while reading configuration xml file." + vbNewLine + "Please restart Outlook", "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Error)
            If File.Exists(AppPath & "zalmenia_config.xml") Then
                My.Computer.FileSystem.CopyFile(AppPath & "zalmenia_config.xml", CUAppDATA + "\Zalmenia\zalmenia_config.xml", True)
                Addtrace("DEFAULT CONFIG FILE RESTORED")
            Else
                MessageBox.Show("Configuration file is missing the the installed folder." + vbNewLine + " Please try reinstalling the add-in.", "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Addtrace("Config file missing in the AppPath.")
            End If
            Return False
        Finally
            cDoc = Nothing

        End Try
    End Function

    ''' <summary>
    ''' If the item was never sent, it is saved so it has an EntryID. It is then reopened through a
    ''' Redemption RDOSession that shares Outlook's MAPI session and deleted there. Errors are only
    ''' traced. There is no Handles clause, so the method runs only if attached with AddHandler.
    ''' </summary>
    Private Sub TempMailItem_Close(ByRef Cancel As Boolean)

        If Not OpenedMailItem.Sent Then
            Try
                OpenedMailItem.Save()

                Dim oRDOSession As Object = CreateObject("Redemption.RDOSession")
                oRDOSession.MAPIOBJECT = Globals.ThisAddIn.Application.Session.MAPIOBJECT

                Dim oItem As Object = oRDOSession.GetItemFromID(OpenedMailItem.EntryID)

                MsgBox("Closing TempMailItem - sender name : " & oItem.SenderName)
                If Not oItem Is Nothing Then
                    oItem.Delete()
                End If
                oItem = Nothing
            Catch ex As Exception
                Addtrace("Error while deleting mailitem - " & ex.Message)
            End Try
        End If

    End Sub
    Private Sub TempMailItem_Send(ByRef Cancel As Boolean)
    End Sub

    ''' <summary>
    ''' Builds the read toolbar only for a saved item, one whose EntryID is not Nothing, and only
    ''' for the matching editor. When the version starts with "11" the editor must be HTML; when it
    ''' starts with "12" it must be Word. Other versions get no toolbar here. There is no Handles
    ''' clause on this method either.
    ''' </summary>
    Private Sub CurrentMail_Open(ByRef Cancel As Boolean)

        If TypeOf CurrentMail Is Outlook.MailItem Then
            If CurrentMail.EntryID IsNot Nothing Then
                ' Takes the first two characters of Application.Version; a version string starting
                ' "12." gives "12".
                Dim myOlVersion As String = Globals.ThisAddIn.Application.Version.Substring(0, 2)

                If myOlVersion = "11" Then
                    If CurrentInsp.EditorType = Outlook.OlEditorType.olEditorHTML Then
                        CreateToolbarForReadMail(CurrentMail.GetInspector)
                    End If
                ElseIf myOlVersion = "12" Then
                    If CurrentInsp.EditorType = Outlook.OlEditorType.olEditorWord Then
                        CreateToolbarForReadMail(CurrentMail.GetInspector)
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs on the worker thread started by ActionButtonClickIns. ShowDialog blocks that thread
    ''' until the form closes or the click handler's Finally aborts the thread.
    ''' </summary>
    Private Sub ShowProgressBar()
        Try

            progress = New theProgress()
            progress.ShowDialog()

        Catch ex As Exception
            Addtrace("Err ShwPrgBar: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a toolbar action on an open mail. The clicked caption selects a content flag from
    ''' the shared button list. Flag "2" only opens a hidden browser form with a link. Otherwise it
    ''' shows progress on a second thread and asks the server whether files for this mail should be
    ''' sent. It then uploads attachments, an attachment list and possibly the HTML body. Finally it
    ''' builds the full link and opens it in the hidden form; errors are reported once in Finally.
    ''' </summary>
    Private Sub ActionButtonClickIns(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean)
        Dim errChckDir As Boolean = False
        Dim errUploadAttach As Boolean = False

        Dim aUrl As String = ""
        Dim mFrm As cb = Nothing
        Dim tempMsgId As String = ""

        Dim thProgress As Thread = New Thread(New ThreadStart(AddressOf ShowProgressBar))
        Dim tagParts() As String
        Dim cntFlag As String = ""
        Dim sfMail As Object
        Dim str1 As String

        ' NDR reports are rejected before any work starts. This exit lies outside the Try, so
        ' nothing needs cleaning up.
        If CurrentInsp.CurrentItem.MessageClass = "REPORT.IPM.Note.NDR" Then
            MessageBox.Show("Processing this email is not allowed. This is not standard email message.", "Zalmenia")
            Exit Sub
        End If
        Try
            thProgress = New Thread(New ThreadStart(AddressOf ShowProgressBar))
        Catch ex As Exception
            Addtrace("Error while instatiating Thread Obj - " & ex.Message)
        End Try

        ' Redemption's SafeMailItem wraps the current item so a MAPI field can be read by numeric
        ' tag. This read sits outside the Try, so an error here leaves the handler uncaught.
        sfMail = CreateObject("Redemption.SafeMailItem")
        sfMail.Item = CurrentInsp.CurrentItem

        str1 = sfMail.Fields(6619166)

        Try
            ' Compares each button's label attribute with the caption; the first match supplies
            ' the content attribute. With no match, cntFlag stays "".
            For cCount = 0 To ZalmeniaButtonNavigator.Count - 1
                If ZalmeniaButtonNavigator.Item(cCount).Attributes.GetNamedItem("label").Value = Ctrl.Caption Then
                    cntFlag = ZalmeniaButtonNavigator.Item(cCount).Attributes.GetNamedItem("content").Value
                    Exit For
                End If
            Next
            tagParts = Ctrl.Tag.ToString.Split(":")
            Dim flgUC As Boolean = False
            ' Tags whose first part is 1001 to 1004 force cntFlag to 1 and set flgUC, which adds
            ' the HTML body upload and the recipients file. Assigning 1 to the String gives "1".
            If tagParts(0) = "1001" OrElse tagParts(0) = "1002" OrElse tagParts(0) = "1003" OrElse tagParts(0) = "1004" Then
                cntFlag = 1
                flgUC = True
            End If
            ' Flag "2" skips all uploads. The link is built directly, with the MAPI field value as
            ' emailid. sec_soket "1" selects https; any other value selects http.
            If cntFlag = "2" Then
                Dim sTag As String = Ctrl.Tag.ToString
                tagParts = sTag.Split(":")
                RstrLink = ""
                If strUrl IsNot Nothing AndAlso strUrl <> "" Then
                    If sec_soket = "1" Then
                        RstrLink = "https://" & strUrl & strUrlFromXml & "emode=" + "IN" & "&cmpcd=" + WebUtility.UrlEncode(cmpcd) & "&uname=" + WebUtility.UrlEncode(uname) & "&pkey=" + WebUtility.UrlEncode(pkey) & "&apmid=" & tagParts(0) & "&cntFlag=" & cntFlag & "&emailid=" & WebUtility.UrlEncode(str1)
                    Else
                        RstrLink = "http://" & strUrl & strUrlFromXml & "emode=" + "IN" & "&cmpcd=" + WebUtility.UrlEncode(cmpcd) & "&uname=" + WebUtility.UrlEncode(uname) & "&pkey=" + WebUtility.UrlEncode(pkey) & "&apmid=" & tagParts(0) & "&cntFlag=" & cntFlag & "&emailid=" & WebUtility.UrlEncode(str1)
                    End If
                    If RstrLink <> "" And Not RstrLink Is Nothing Then
                        ' The link is also stored in the shared msgId before the hidden cb form is
                        ' shown with it.
                        msgId = RstrLink
                        mFrm = New cb()
                        mFrm.RedirectToUrl = RstrLink
                        mFrm.Show()
                        mFrm.Visible = False
                    End If
                Else
                    MsgBox("Please specify the URL in option dialog.", MsgBoxStyle.Information, "Zalmenia")
                End If
            Else
                If Globals.ThisAddIn.Application.ActiveInspector().CurrentItem.messageclass = "REPORT.IPM.Note.NDR" Then 'NDR - message class
                    MsgBox("This is not standard email message.", MsgBoxStyle.Information, "Zalmenia")
                    Exit Sub
                End If

                ' The progress dialog starts here. Every exit after this point, including Exit
                ' Sub, passes through the outer Finally, which aborts the thread.
                thProgress.Start()
                thProgress.IsBackground = True

                ' The mail id is the second half of the EntryID; a 140-character EntryID gives its
                ' last 70 characters. The same id is used for every upload below and for the final
                ' link.
                tempMsgId = CType(CurrentInsp.CurrentItem, Outlook.MailItem).EntryID.ToString.Substring(CType(CurrentInsp.CurrentItem, Outlook.MailItem).EntryID.Length / 2)

                Dim strResponse2 As String = ""
                Dim wbClient2 As WebClient = New WebClient()
                Try
                    If strUrl <> "" Then
                        Dim strFullUrl2 As String
                        If sec_soket = "1" Then
                            strFullUrl2 = "https://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & tempMsgId & "&fileCheck=1"
                        Else
                            strFullUrl2 = "http://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & tempMsgId & "&fileCheck=1"
                        End If

                        wbClient2.Headers.Add("Content-Type", "binary/octet-stream")
                        ' The check sends mailId and fileCheck=1 in both the query and the POST
                        ' body. Only a trimmed reply of exactly "0" leads to the uploads below.
                        ' Any other reply, or a failure, skips them and goes straight to building
                        ' the link.
                        Dim arrData2 As Byte() = System.Text.Encoding.ASCII.GetBytes("mailId=" & tempMsgId & "&fileCheck=1")
                        Dim arrRes2 As Byte() = wbClient2.UploadData(strFullUrl2, "POST", arrData2)
                        strResponse2 = System.Text.Encoding.ASCII.GetString(arrRes2).Trim()
                    Else
                        MessageBox.Show("Please provide valid URL in the Options pop-up", "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Exit Sub
                    End If
                Catch ex As Exception
                    Addtrace("ERROR OCCURED WHILE SENDING REQUEST TO CHECK FOR FOLDER IN SERVER - " + ex.Message)
                    Addtrace("Web Output: " & strResponse2)
                    errChckDir = True
                Finally
                    wbClient2.Dispose()
                    wbClient2 = Nothing
                End Try


                If strResponse2 = "0" Then
                    Dim attachmentPath As String = ""
                    For Each Attmnts As Outlook.Attachment In Globals.ThisAddIn.Application.ActiveInspector.CurrentItem.Attachments
                        chkattach = False
                        'Upload attachment
                        Try
                            ' Each attachment is saved under tmpFldr\Zalmenia, with spaces turned
                            ' into underscores. An existing copy is deleted first. If that copy is
                            ' open, the user is told and the attachment is skipped.
                            If File.Exists(tmpFldr & "\Zalmenia\" & Path.GetFileName(Attmnts.FileName.Replace(" ", "_"))) Then
                                If IsFileOpen(tmpFldr & "\Zalmenia\" & Path.GetFileName(Attmnts.FileName.Replace(" ", "_"))) Then
                                    MessageBox.Show("Please close file - """ & Attmnts.FileName.Replace(" ", "_") & """ before proceed.", "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                    Continue For
                                Else
                                    File.Delete(tmpFldr & "\Zalmenia\" & Path.GetFileName(Attmnts.FileName.Replace(" ", "_")))
                                End If
                            End If

                            attachmentPath = tmpFldr & "\Zalmenia\" & Path.GetFileName(Attmnts.FileName.Replace(" ", "_"))
                            Attmnts.SaveAsFile(attachmentPath)
                        Catch ex As Exception
                            chkattach = True
                            Addtrace("Error occured while saving attachment: " & ex.Message)
                        End Try
                        Dim strResponse As String = ""
                        Dim wbClient As WebClient = New WebClient()
                        Dim strFullUrl As String = ""
                        ' The upload runs only when saving succeeded. A reply other than "1" is
                        ' only traced and does not count as an error. The temporary copy is
                        ' deleted in Finally whether or not the upload worked.
                        If chkattach = False Then
                            Try
                                If Not attachmentPath = "" And File.Exists(attachmentPath) Then
                                    strResponse = ""

                                    If strUrl <> "" Then
                                        If sec_soket = "1" Then
                                            strFullUrl = "https://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & tempMsgId
                                        Else
                                            strFullUrl = "http://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & tempMsgId
                                        End If

                                        wbClient.Headers.Add("Content-Type", "binary/octet-stream")

                                        Dim arrRes As Byte() = wbClient.UploadFile(strFullUrl, "POST", attachmentPath)

                                        strResponse = System.Text.Encoding.ASCII.GetString(arrRes).Trim()

                                        If Not strResponse.Trim() = "1" Then
                                            Addtrace("Attachments not processed. Upload check: " & strResponse)
                                        End If
                                    Else
                                        MessageBox.Show("Please provide valid URL in the Options pop-up", "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                        ' Exit Sub still runs the outer Finally, so the progress
                                        ' thread is aborted and collected errors are reported.
                                        Exit Sub
                                    End If
                                Else
                                    Continue For
                                End If
                            Catch ex As Exception
                                Addtrace("ERROR OCCURED WHILE UPLOADING ATTACHMENTS - " + ex.Message)
                                Addtrace("Web Output: " & strResponse)
                                errUploadAttach = True
                            Finally
                                Try
                                    If File.Exists(tmpFldr & "\Zalmenia\" & Path.GetFileName(Attmnts.FileName.Replace(" ", "_"))) Then
                                        My.Computer.FileSystem.DeleteFile((tmpFldr & "\Zalmenia\" & Path.GetFileName(Attmnts.FileName.Replace(" ", "_"))))
                                    End If

                                    wbClient.Dispose()
                                Catch ex As Exception
                                    Addtrace("Error while deleting att - " & ex.Message)
                                End Try
                            End Try
                        End If
                    Next

                    ' Sends the attachment name list even when there are no attachments. Its
                    ' return value is not used.
                    SendAttList(CurrentInsp.CurrentItem, tempMsgId)
                    'Upload mail content as message.html file.
                    If flgUC Then
                        Try
                            Using strm As StreamWriter = File.CreateText(tmpFldr & "\Zalmenia\message.html")
                                strm.WriteLine(Globals.ThisAddIn.Application.ActiveInspector().CurrentItem.HTMLBody)
                            End Using
                        Catch ex As Exception
                            MsgBox("Error occured while saving mail content. ")
                        End Try

                        ' For tags 1001 to 1004 only, the HTML body written to message.html is
                        ' uploaded under the same mail id and then deleted in Finally.
                        Dim wbClient As WebClient = New WebClient()
                        Dim strURLMsg As String = ""
                        Try
                            If strUrl <> "" OrElse strUrlFromXml <> "" Then
                                If sec_soket = "1" Then
                                    strURLMsg = "https://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & tempMsgId
                                Else
                                    strURLMsg = "http://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & tempMsgId
                                End If

                                wbClient.Headers.Add("Content-Type", "binary/octet-stream")
                                Dim arrRes2 As Byte() = wbClient.UploadFile(strURLMsg, "POST", tmpFldr & "\Zalmenia\message.html")
                                Dim strOutput2 As String = System.Text.Encoding.UTF8.GetString(arrRes2, 0, arrRes2.Length).Trim()
                            Else
                                MessageBox.Show("Please provide valid URL in the Options pop-up", "Zalmenia")
                            End If
                        Catch ex As Exception
                            Addtrace("ERROR OCCURED WHILE UPLOADING MAIL CONTENT : " + ex.Message)
                        Finally
                            Try
                                If File.Exists(tmpFldr & "\Zalmenia\message.html") Then
                                    My.Computer.FileSystem.DeleteFile(tmpFldr & "\Zalmenia\message.html")
                                End If
                                wbClient.Dispose()
                            Catch ex As Exception
                                Addtrace("Error while deleting msg file: " & ex.Message)
                            End Try
                        End Try
                    End If
                End If

                Try
                    If Globals.ThisAddIn.Application.ActiveInspector().CurrentItem.messageclass = "REPORT.IPM.Note.NDR" Then 'NDR - message class
                        MsgBox("This is not standard email message.", MsgBoxStyle.Information, "Zalmenia")
                        Exit Sub
                    End If
                    tagParts = Ctrl.Tag.ToString.Split(":")

                    ' CreateLinkWithAtts rebuilds RstrLink from the first part of the tag. The
                    ' mail id and content flag are appended here, whatever the check reply was.
                    CreateLinkWithAtts(tagParts(0))

                    If RstrLink <> "" And Not RstrLink Is Nothing Then
                        aUrl = RstrLink & "&mailId=" & tempMsgId & "&cntFlag=" & cntFlag
                        ' The size parameters fall back to frameWidth 60, PHeight 800 and PWidth
                        ' 800 when the user file left them empty.
                        If cntFlag = "1" Then 'unique contacts based assignments
                            If Not FrameWidth = "" Then
                                aUrl = aUrl & "&frameWidth=" & FrameWidth
                            Else
                                aUrl &= "&frameWidth=60"
                            End If
                            If Not PHeight = "" Then
                                aUrl = aUrl & "&PHeight=" & PHeight
                            Else
                                aUrl &= "&PHeight=800"
                            End If
                            If Not PWidth = "" Then
                                aUrl = aUrl & "&PWidth=" & PWidth
                            Else
                                aUrl &= "&PWidth=800"
                            End If
                            Dim strFinalCcts As String = ""
                            Try
                                ' For tags 1001 to 1004, a PHP file is written with $email_to,
                                ' $email_cc and $email_time from GetRecipientsFromMail. It also
                                ' gets $email_rcpts, set to the current user's address. The file
                                ' is uploaded under the mail id and deleted afterwards. The sender
                                ' name goes into the URL instead.
                                If flgUC = True Then

                                    ' AppendAllText adds to any existing file, so a leftover copy
                                    ' is removed first.
                                    If File.Exists(tmpFldr & "\Zalmenia\mail_details.php") Then
                                        File.Delete(tmpFldr & "\Zalmenia\mail_details.php")
                                    End If

                                    File.AppendAllText(tmpFldr & "\Zalmenia\mail_details.php", "<?php " & vbNewLine)

                                    'Add Emails.
                                    Dim mailAddrs As String = GetRecipientsFromMail(Globals.ThisAddIn.Application.ActiveInspector.CurrentItem)
                                    If Not mailAddrs = "" Then
                                        File.AppendAllText(tmpFldr & "\Zalmenia\mail_details.php", mailAddrs)
                                    End If

                                    Dim us As String = CurrentInsp.Session.CurrentUser.AddressEntry.Address
                                    Dim emailFrom As String = Globals.ThisAddIn.Application.ActiveInspector.CurrentItem.SenderName
                                    If Not emailFrom = "" Then
                                        aUrl = aUrl & "&email_fname=" & WebUtility.UrlEncode(emailFrom)
                                    End If
                                    If Not us = "" Then
                                        File.AppendAllText(tmpFldr & "\Zalmenia\mail_details.php", "$email_rcpts='" & EscapePhpLiteral(us) & "';")
                                    End If

                                    File.AppendAllText(tmpFldr & "\Zalmenia\mail_details.php", vbNewLine & "?> ")
                                    'Upload emails file to sever.
                                    Dim strURLMsg As String = ""
                                    Dim wbClient As WebClient = New WebClient()
                                    Dim strOutput2 As String = ""

                                    Try
                                        If strUrl <> "" Then
                                            If sec_soket = "1" Then
                                                strURLMsg = "https://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & tempMsgId
                                            Else
                                                strURLMsg = "http://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & tempMsgId
                                            End If

                                            wbClient.Headers.Add("Content-Type", "binary/octet-stream")
                                            Dim arrRes2 As Byte() = wbClient.UploadFile(strURLMsg, "POST", tmpFldr & "\Zalmenia\mail_details.php")
                                            strOutput2 = System.Text.Encoding.UTF8.GetString(arrRes2, 0, arrRes2.Length).Trim()
                                        Else
                                            MsgBox("Please provide valid URL in the Options pop-up", MsgBoxStyle.Information, "Zalmenia")
                                        End If
                                    Catch ex As Exception
                                        MessageBox.Show("Error while sending emails to server." & vbNewLine & "Details: " & ex.Message, "Zalmenia")
                                        Addtrace("Error while sending emails addrs. Details: " & ex.Message)
                                        If Not strOutput2 = "" Then
                                            Addtrace("WebClient Output: " & strOutput2)
                                        End If

                                    Finally
                                        Try
                                            If File.Exists(tmpFldr & "\Zalmenia\mail_details.php") Then
                                                My.Computer.FileSystem.DeleteFile((tmpFldr & "\Zalmenia\mail_details.php"))
                                            End If
                                            wbClient.Dispose()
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

                        'Add JOBID and RECID as parameters.
                        Try
                            Dim mItem As Outlook.MailItem = Globals.ThisAddIn.Application.ActiveInspector().CurrentItem
                            Dim sfItem As New Redemption.SafeMailItem
                            sfItem.Item = mItem
                            Dim internetHeaders As String = ""
                            Try
                                ' The header text is read through Redemption by numeric tag. If
                                ' that fails, the user is told, and Exit Try leaves only this
                                ' inner block. The link is then still opened, without header ids.
                                internetHeaders = sfItem.Fields(&H7D001E)
                            Catch ex As Exception
                                MessageBox.Show("Redemption libraries might not have registered correctly." + vbNewLine + "Please try after reinstalling.", "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                Addtrace("Error while getting internet headers. Details: " & ex.Message)
                                Exit Try
                            End Try

                            If Not internetHeaders = "" Then
                                ' The text is split into lines on CR, and each line is split on
                                ' every colon. Only the trimmed part between the first colon and
                                ' any second colon is used. For example, "JOBID: 42" adds
                                ' &JBCID=42 and "RECID: 7" adds &RECID=7.
                                Dim headerCollection() As String = internetHeaders.Split(vbCr)
                                For Each header As String In headerCollection
                                    If header.Contains("JOBID") OrElse header.Contains("RECID") Then
                                        Dim hdrParts() As String = header.Split(":")
                                        If hdrParts(0).Trim() = "JOBID" Then
                                            aUrl = aUrl & "&JBCID=" & WebUtility.UrlEncode(hdrParts(1).Trim())
                                        ElseIf hdrParts(0).Trim() = "RECID" Then
                                            aUrl = aUrl & "&RECID=" & WebUtility.UrlEncode(hdrParts(1).Trim())
                                        End If
                                    End If
                                Next
                            End If
                        Catch ex As Exception
                            Addtrace("Error while getting headers - " & ex.Message)
                        End Try

                        ' The cb form receives the URL before Show and is hidden right away.
                        mFrm = New cb()
                        mFrm.RedirectToUrl = aUrl
                        mFrm.Show()
                        mFrm.Visible = False

                    Else
                        MsgBox("Please specify the URL in option dialog.", MsgBoxStyle.Information, "Zalmenia")
                    End If
                Catch ex As Exception
                    MsgBox("Error occured while opening Browser. Please try again. " & vbNewLine & ex.Message, MsgBoxStyle.Information, "Zalmenia")
                    Addtrace("aUrl : " & HideKey(aUrl))
                End Try
            End If
        Catch ex As Exception
            Addtrace("Exception occurred while ActionButtonClick - " & ex.Message)
        Finally

            Try
                If thProgress.IsAlive Then
                    thProgress.Abort()
                End If
            Catch ex As Exception
                MessageBox.Show("Unble to open Zalmenia popup: " & ex.Message, "Zalmenia")
                Addtrace("ERR_ABORT_THRD: " & ex.Message)
            End Try

            If Not mFrm Is Nothing Then
                mFrm = Nothing
            End If
            thProgress = Nothing

            ' Errors from the check, from saving and from uploading are gathered into one message.
            ' The flags are then cleared, including the chkattach field.
            Dim errStr As String = ""
            If errChckDir Then
                errStr = errStr & "Error occured while checking for folder in server." & vbNewLine
            End If
            If chkattach Then
                errStr = errStr & "Error occured while getting attachments" & vbNewLine
            End If
            If errUploadAttach Then
                errStr = errStr & "Error occured while uploading attachments." & vbNewLine
            End If

            If Not errStr = "" Then
                MessageBox.Show(errStr, "Zalmenia")
            End If

            errChckDir = False
            chkattach = False
            errUploadAttach = False
        End Try
    End Sub

    ''' <summary>
    ''' Writes a PHP file that sets $atmnts to the attachment names joined with ^. Spaces become
    ''' underscores and apostrophes become $$$ before escaping; "my file.pdf" and "x.doc" give
    ''' $atmnts='my_file.pdf^x.doc';. With no attachments, the file is empty but still uploaded. The
    ''' file is posted under theEntryId and then deleted, and the path is returned. If an old copy
    ''' cannot be deleted, it returns "" without uploading.
    ''' </summary>
    Private Function SendAttList(ByVal olMail As Outlook.MailItem, ByVal theEntryId As String) As String
        Dim tmpLocation As String = tmpFldr & "\Zalmenia\" & "atmt_details.php"
        Dim attNames As String = ""

        For Each matt As Outlook.Attachment In olMail.Attachments
            If attNames = "" Then
                attNames = "<?php" & vbNewLine & "$atmnts='" & EscapePhpLiteral(matt.FileName.Replace(" ", "_").Replace("'", "$$$"))
            Else
                attNames = attNames + "^" + EscapePhpLiteral(matt.FileName.Replace(" ", "_").Replace("'", "$$$"))
            End If
        Next
        If Not attNames = "" Then
            attNames += "';" + vbNewLine + "?>"
        End If
        Try
            If File.Exists(tmpLocation) Then
                File.Delete(tmpLocation)
            End If
        Catch ex As Exception
            MessageBox.Show("Unable to delete files from Temp. Please clean Temp Folder.", "Zalmenia")
            Return ""
        End Try

        ' AppendAllText creates the file fresh, because any earlier copy was removed just above.
        File.AppendAllText(tmpLocation, attNames)

        Dim strURLMsg As String = ""
        Dim wbClient As WebClient = New WebClient()

        Try
            If sec_soket = "1" Then
                strURLMsg = "https://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & theEntryId
            Else
                strURLMsg = "http://" & strUrl & "/zalmenia/outlook/file_upload.php?mailId=" & theEntryId
            End If

            wbClient.Headers.Add("Content-Type", "binary/octet-stream")
            Dim arrRes2 As Byte() = wbClient.UploadFile(strURLMsg, "POST", tmpLocation)
            Dim strOutput2 As String = System.Text.Encoding.UTF8.GetString(arrRes2, 0, arrRes2.Length).Trim()
        Catch ex As Exception
            Addtrace("ERROR OCCURED WHILE UPLOADING MAIL CONTENT : " + ex.Message)
        Finally
            Try
                If File.Exists(tmpLocation) Then
                    My.Computer.FileSystem.DeleteFile(tmpLocation)
                End If
                wbClient.Dispose()
            Catch ex As Exception
                Addtrace("Error while deleting file: " & ex.Message)
            End Try
        End Try
        Return tmpLocation
    End Function

    ''' <summary>
    ''' Returns PHP assignments for the To list, the Cc list and the received time, each ending in a
    ''' newline. To entries use the address entry's Address; Cc entries use the recipient's Address;
    ''' other types are skipped. The Recipients collection is indexed from 1. For example, To
    ''' entries A and B give $email_to='A;B';. On error it shows and traces the problem and returns
    ''' what was built so far.
    ''' </summary>
    Private Function GetRecipientsFromMail(ByVal olMail As Outlook.MailItem) As String
        Dim emailCC As String = ""
        Dim strTo As String = ""
        Dim emailDtls As String = ""
        Dim emailDtls1 As String = ""
        Try
            Dim myRecipients As Outlook.Recipients = olMail.Recipients


            Dim myNumberOfRecipients As Integer = myRecipients.Count
            Dim currentRecipient As Integer

            For currentRecipient = 1 To myNumberOfRecipients
                If myRecipients.Item(currentRecipient).Type = Outlook.OlMailRecipientType.olTo Then
                    strTo = strTo & myRecipients.Item(currentRecipient).AddressEntry.Address & ";"
                ElseIf myRecipients.Item(currentRecipient).Type = Outlook.OlMailRecipientType.olCC Then
                    emailCC = emailCC & myRecipients.Item(currentRecipient).Address & ";"
                End If
            Next
            If Not strTo = "" Then
                If strTo(strTo.Length - 1) = ";" Then
                    strTo = strTo.Substring(0, strTo.Length - 1)
                End If
                emailDtls1 = "$email_to='" & EscapePhpLiteral(strTo) & "'; " & vbNewLine
            End If

            If Not emailCC = "" Then
                If emailCC(emailCC.Length - 1) = ";" Then
                    emailCC = emailCC.Substring(0, emailCC.Length - 1)
                End If
                emailDtls1 = emailDtls1 & "$email_cc='" & EscapePhpLiteral(emailCC) & "'; " & vbNewLine
            End If

            ' The received time is formatted as a long date ("D") plus a short time ("t") in the
            ' current culture, followed by ";".
            Dim rcvdDtStr As String = olMail.ReceivedTime.ToString("D")
            Dim rcvdTmStr As String = olMail.ReceivedTime.ToString("t")
            emailDtls = rcvdDtStr & " " & rcvdTmStr & ";"
            emailDtls1 = emailDtls1 & "$email_time='" & EscapePhpLiteral(emailDtls) & "'; " & vbNewLine
        Catch ex As Exception
            MessageBox.Show("Error in GetRecipientsFromMail:" & ex.Message & vbNewLine & ex.StackTrace, "Zalmenia")
            Addtrace("Error in GetCcFromMail:" & ex.Message & vbNewLine & ex.StackTrace)
        End Try
        Return emailDtls1
    End Function

    ''' <summary>
    ''' Rebuilds RstrLink for incoming mail from the sender address read through Redemption, the
    ''' sender name and an encoded subject. If strUrl is empty, RstrLink stays "".
    ''' </summary>
    Private Sub CreateLinkWithAtts(ByVal Ctlid As String)
        Dim emode As String
        Dim email As String
        Dim sname As String
        Dim subj As String

        emode = "IN"
        email = ""
        sname = ""
        subj = ""

        Try
            Dim sfMail As Object
            RstrLink = ""
            Dim Attachments As String = ""

            sfMail = CreateObject("Redemption.SafeMailItem")
            sfMail.Item = CurrentInsp.CurrentItem


            email = sfMail.Fields(6619166)


            With Globals.ThisAddIn.Application.ActiveInspector().CurrentItem
                subj = .Subject ' get subject
                sname = .SenderName
            End With
            'check if contains apostrophe(')
            If subj.Contains("'") Then
                ' Each special character in the subject is swapped for a fixed token before URL
                ' encoding. No token contains a character replaced later, so the steps don't
                ' interfere, and the second # step finds nothing. For example, "A&B (1)" becomes
                ' "A$*^B *@*1@*@".
                subj = subj.Replace("'", "/@$")
            End If
            If subj.Contains("#") Then
                subj = subj.Replace("#", "@*$")
            End If
            If subj.Contains("(") Then
                subj = subj.Replace("(", "*@*")
            End If
            If subj.Contains(")") Then
                subj = subj.Replace(")", "@*@")
            End If
            If subj.Contains("&") Then
                subj = subj.Replace("&", "$*^")
            End If
            If subj.Contains("#") Then
                subj = subj.Replace("#", "@*$")
            End If
            If subj.Contains("%") Then
                subj = subj.Replace("%", "@**$")
            End If
            If subj.Contains("+") Then
                subj = subj.Replace("+", "/$@")
            End If
            If subj.Contains("\") Then
                subj = subj.Replace("\", "$@*")
            End If
            If subj.Contains(Chr(34)) Then
                subj = subj.Replace(Chr(34), "$qt$")
            End If

            If strUrl IsNot Nothing AndAlso strUrl <> "" Then

                If sec_soket = "1" Then

                    ' sec_soket "1" selects https, any other value http. The default strUrlFromXml
                    ' ends with ?, so the parameters follow it directly.
                    RstrLink = "https://" & strUrl & strUrlFromXml & "emode=" & emode & "&cmpcd=" + WebUtility.UrlEncode(cmpcd) & "&uname=" + WebUtility.UrlEncode(uname) & "&pkey=" + WebUtility.UrlEncode(pkey) & "&apmid=" & Ctlid & "&email=" & WebUtility.UrlEncode(email) & "&sname=" & WebUtility.UrlEncode(sname) & "&subj=" & WebUtility.UrlEncode(subj)

                Else

                    RstrLink = "http://" & strUrl & strUrlFromXml & "emode=" & emode & "&cmpcd=" + WebUtility.UrlEncode(cmpcd) & "&uname=" + WebUtility.UrlEncode(uname) & "&pkey=" + WebUtility.UrlEncode(pkey) & "&apmid=" & Ctlid & "&email=" & WebUtility.UrlEncode(email) & "&sname=" & WebUtility.UrlEncode(sname) & "&subj=" & WebUtility.UrlEncode(subj)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Exception occurred while creating link for Zalmenia. ", "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Addtrace("Exception occurred in CreateLinkWithAtts - " & ex.Message)
            Addtrace("CREATED LINK : " & HideKey(RstrLink))
        Finally
        End Try
    End Sub

    'Escapes text for use inside a single-quoted PHP string literal.
    Friend Shared Function EscapePhpLiteral(ByVal text As String) As String
        If String.IsNullOrEmpty(text) Then
            Return text
        End If
        ' Backslashes are doubled before quotes are escaped; in the reverse order, the backslash
        ' added for each quote would be doubled too. For example, O'Neil\x becomes O\'Neil\\x.
        ' Nothing and empty strings are returned unchanged.
        Return text.Replace("\", "\\").Replace("'", "\'")
    End Function

    'Hides the password in text written to the trace log.
    Friend Shared Function HideKey(ByVal text As String) As String
        ' An empty pkey must be skipped, because String.Replace throws on an empty search string.
        If String.IsNullOrEmpty(text) OrElse String.IsNullOrEmpty(pkey) Then
            Return text
        End If
        ' Masks both the raw password and its URL-encoded form, since the links carry the encoded
        ' form. For example, pkey "a b" is also found as "a+b".
        Return text.Replace(pkey, "****").Replace(WebUtility.UrlEncode(pkey), "****")
    End Function
End Class
