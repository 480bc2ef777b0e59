Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports LanteRa
Imports Xunit
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' One test a job, in the order a user meets them, each followed by the rules its path rests on.
''' </summary>
<TestCaseOrderer("WrittenOrder", "LanteRa.Tests")>
Public Class AddInTests
    Implements IClassFixture(Of Host)

    ''' <summary>
    ''' The key under which the add-in's saved settings in csaddin.xml decrypt; tests pass it to
    ''' Decrypt to read back the password and company ID that the options dialog wrote.
    ''' </summary>
    Private Const Key As String = "ENCRYPTION_KEY_PLACEHOLDER"
    ''' <summary>
    ''' One shared fixture, so all tests use a single Outlook session and server, and each test
    ''' starts from whatever state the tests written above it left.
    ''' </summary>
    Private ReadOnly fx As Host
    Private ReadOnly url As String

    Public Sub New(ByVal fx As Host)
        Me.fx = fx
        url = "127.0.0.1:" & fx.Port
    End Sub

    ''' <summary>
    ''' Files the add-in keeps in its application-data folder, such as csaddin.xml,
    ''' zalmenia_config.xml and ZalmeniaTrace.txt.
    ''' </summary>
    Private Shared Function AppFile(ByVal name As String) As String
        Return Path.Combine(Host.AppData, name)
    End Function

    Private Shared Function ServerFile(ByVal name As String) As String
        ' Files in the fixture's copy of the server data under Root; tests read them to check
        ' uploads and edit them to steer what the server answers.
        Return Path.Combine(Host.Root, "server", name)
    End Function

    Private Shared Function Csaddin() As XmlDocument
        Dim doc As New XmlDocument
        ' Loaded again on every call, so assertions see what the add-in saved last and never an
        ' earlier copy.
        doc.Load(AppFile("csaddin.xml"))
        Return doc
    End Function

    Private Shared Function Lines(ByVal output As String) As String()
        ' Splits printed output into lines and drops the "> " prompt pieces and empty entries, so
        ' "> \n  Zalmenia\r\n" yields only "  Zalmenia"; tests then pick fixed positions with Skip
        ' and Take.
        Return output.Split({vbLf, vbCr, "> "}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Private Shared Function Popups() As String()
        ' Each line is one logged pop-up request, and Popup parses it. Before the first request
        ' the file does not exist, and the result is an empty array instead of an exception.
        Return If(File.Exists(ServerFile("popups.txt")), File.ReadAllLines(ServerFile("popups.txt")), {})
    End Function

    ''' <summary>Runs the command, waits for the pop-up request it makes and returns its parameters.</summary>
    Private Function Popup(ByVal command As String) As Specialized.NameValueCollection
        ' Counted before the command runs, so the wait ends only on a line that this command
        ' added, not on an earlier one.
        Dim before As Integer = Popups().Length
        fx.Run(command)
        ' The request reaches the server after the click returns, so the file is polled (up to
        ' WaitFor's 30 seconds) instead of read straight away.
        Host.WaitFor(Function() Popups().Length > before)
        ' Parses the text after the newest line's first "?" as a query string; for example,
        ' "...?mailId=ab&apmid=1001" gives mailId "ab" and apmid "1001", with escapes decoded.
        Return Web.HttpUtility.ParseQueryString(Popups().Last().Split("?"c)(1))
    End Function

    ''' <summary>The server's folder for a mail: it is named after the second half of the EntryID.</summary>
    Private Shared Function MailFolder(ByVal folder As String, ByVal item As Integer) As String
        ' item is Outlook's one-based index into the folder's Items, and the folder is looked up
        ' by display name.
        Dim entryId As String = Start.OutlookApp.Session.Folders.Find(Function(f) f.Name = folder).Items.Item(item).EntryID
        ' Integer division picks the later half; a 40-character EntryID gives its last 20
        ' characters, and a 41-character one gives Substring(20), which is 21 characters.
        Return ServerFile("mails/" & entryId.Substring(entryId.Length \ 2))
    End Function

    Private Shared Function Names(ByVal folder As String) As String()
        ' Only file names are kept, sorted ordinally, so comparisons with the expected arrays
        ' depend on neither the file system's listing order nor the culture.
        Return Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal).ToArray()
    End Function

    Private Shared Function RegisteredExplorers() As ExplorerWrapperCollection
        ' ExplorerList is a private shared field and is read by reflection to count the wrappers
        ' registered for main windows; if the field is renamed, GetField returns Nothing and this
        ' call throws.
        Return GetType(ExplorerHelperClass).GetField("ExplorerList", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
    End Function

    <Fact>
    Public Sub StartUpRecreatesTheTempFolderAndCopiesTheDefaultConfig()
        ' The fixture put stale.txt in Temp before loading, so an empty folder shows that start-up
        ' cleared it and made it again.
        Assert.Empty(Directory.GetFiles(Host.Temp))
        ' The default config shipped beside the test assembly must be copied unchanged into the
        ' application-data folder.
        Assert.Equal(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "zalmenia_config.xml")), File.ReadAllText(AppFile("zalmenia_config.xml")))
        Assert.Contains("Add in started", File.ReadAllText(AppFile("ZalmeniaTrace.txt")))
    End Sub

    <Fact>
    Public Sub MainWindowsGetTheBarWhenActivatedAndLoseItWhenClosed()
        ' The fifth to seventh printed lines are the bar's menu and its two entries.
        Assert.Equal({"  Zalmenia", "      Options", "      About"}, Lines(fx.Run("list")).Skip(4).Take(3))
        ' Opening a second main window prints its header followed by the bar, which shows that the
        ' bar is added when the window is activated.
        Dim second As String() = Lines(fx.Run("window"))
        Assert.Equal({"Main window 2 of 2: Inbox, 0 selected", "  Zalmenia", "      Options", "      About"}, second)
        ' Kept so that its command bars can still be checked after the window is closed.
        Dim window As Outlook.Explorer = Start.OutlookApp.ActiveExplorer()
        ' One wrapper for each main window: the first one and the one just opened.
        Assert.Equal(2, RegisteredExplorers().Count)
        fx.Run("close")
        ' The closed window no longer has the "Zalmenia Inc." bar, and its wrapper has left the
        ' list.
        Assert.Null(window.CommandBars("Zalmenia Inc."))
        Assert.Equal(1, RegisteredExplorers().Count)
    End Sub

    <Fact>
    Public Sub OptionsChecksTheAccountSavesItEncryptedAndShowsItAgain()
        ' The handler fills in URL, company, user and password, then presses OK; Host.Press always
        ' returns True, so the handler receives no further dialogs.
        fx.Run("click Options", Function(f) TypeOf f Is frmOptions AndAlso Host.Press(f, "OK_Button", "txtZalmeniaURL", url, "txtCompanyID", "ZA01", "txtUserName", "demo", "txtPassword", "demo123"))
        Dim saved As XmlDocument = Csaddin()
        Assert.Equal(url, saved.SelectSingleNode("//URL").InnerText)
        ' The password is not stored as typed, but it decrypts back to the typed text with Key.
        Assert.NotEqual("demo123", saved.SelectSingleNode("//Password").InnerText)
        Assert.Equal("demo123", Decrypt(saved.SelectSingleNode("//Password").InnerText, Key))
        Assert.Equal("ZA01", Decrypt(saved.SelectSingleNode("//CompanyID").InnerText, Key))
        ' The bar was rebuilt, not added twice.
        Assert.Equal(1, Start.OutlookApp.ActiveExplorer().CommandBars.Count)
        ' Set inside the dialog handler on the UI thread; fx.Run returns only after the command
        ' ends, so it is safe to read the value afterwards.
        Dim shown As String = ""
        ' A second visit must show the saved user again; Cancel leaves the settings untouched.
        fx.Run("click Options", Function(f)
                                    If Not TypeOf f Is frmOptions Then Return False
                                    shown = f.Controls.Find("txtUserName", True)(0).Text
                                    Return Host.Press(f, "Cancel_Button")
                                End Function)
        Assert.Equal("demo", shown)
    End Sub

    <Fact>
    Public Sub OptionsRefusesAnAccountTheServerDoesNotKnow()
        ' The handler sees each dialog in turn. On the first visit it presses OK with a wrong
        ' password and returns False; Host answers the refusal box. When the still-open form is
        ' offered again, tried is set and the handler cancels.
        Dim tried As Boolean
        fx.Run("click Options", Function(f)
                                    If Not TypeOf f Is frmOptions Then Return False
                                    If tried Then Return Host.Press(f, "Cancel_Button")
                                    tried = Host.Press(f, "OK_Button", "txtPassword", "wrong")
                                    Return False
                                End Function)
        ' Host keeps the text of each message box it answers; the last one is the refusal.
        Assert.Equal("Please enter valid credentials", fx.Messages.Last())
        ' The refused password was not saved, because the earlier valid one still decrypts.
        Assert.Equal("demo123", Decrypt(Csaddin().SelectSingleNode("//Password").InnerText, Key))
    End Sub

    <Fact>
    Public Sub OptionsTakesAnHttpsAddressAndAPasswordOfAnyCharacters()
        ' Adds to the server data an account whose password needs URL escaping, in the
        ' semicolon-separated form of user, password, company and config file.
        File.AppendAllText(ServerFile("accounts.txt"), "kim;p&ss+1 %;ZA01;demo_config.xml" & vbLf)
        ' Only the messages from this run are compared below.
        Dim before As Integer = fx.Messages.Count
        Dim pressed As Boolean
        Try
            fx.Run("click Options", Function(f)
                                        If Not TypeOf f Is frmOptions Then Return False
                                        If Not pressed Then
                                            ' Starts a profile download with an https address and
                                            ' the new account, and returns False so that the form
                                            ' is offered again after the download.
                                            pressed = Host.Press(f, "DownloadProfilesBtn", "txtZalmeniaURL", "https://" & url, "txtUserName", "kim", "txtPassword", "p&ss+1 %")
                                            Return False
                                        End If
                                        ' The form is cancelled only when DownloadXmlFile reads 0;
                                        ' until then the handler returns False and checks again on
                                        ' later timer ticks.
                                        Return DownloadXmlFile = 0 AndAlso Host.Press(f, "Cancel_Button")
                                    End Function)
        Finally
            ' The typed account is left in the shared uname and pkey, and later tests expect the
            ' demo account there, so they are restored even if the run fails.
            uname = "demo"
            pkey = "demo123"
        End Try
        ' Exactly one message appeared in this run, the success text, and no error box came before
        ' or after it.
        Assert.Equal({"Outlook Profiles downloaded successfully."}, fx.Messages.Skip(before))
    End Sub

    ''' <summary>
    ''' Downloads the profiles with the saved settings and presses OK once DownloadXmlFile reads 0;
    ''' the next two tests both use it.
    ''' </summary>
    Private Sub DownloadProfiles()
        Dim pressed As Boolean
        fx.Run("click Options", Function(f)
                                    If Not TypeOf f Is frmOptions Then Return False
                                    If Not pressed Then
                                        pressed = Host.Press(f, "DownloadProfilesBtn")
                                        Return False
                                    End If
                                    Return DownloadXmlFile = 0 AndAlso Host.Press(f, "OK_Button")
                                End Function)
    End Sub

    <Fact>
    Public Sub DownloadProfilesSavesTheServersConfig()
        DownloadProfiles()
        ' The local config now matches the server's config for the demo account.
        Assert.Equal(File.ReadAllText(ServerFile("demo_config.xml")), File.ReadAllText(AppFile("zalmenia_config.xml")))
        Assert.Equal("Outlook Profiles downloaded successfully.", fx.Messages.Last())
        ' The downloaded profiles appear as menu entries after Options and About.
        Assert.Equal({"      Sales", "      Support"}, Lines(fx.Run("list")).Skip(7).Take(2))
    End Sub

    <Fact>
    Public Sub APageThatIsNoConfigLeavesTheSavedOne()
        ' Kept so the server's file can be put back even if the download throws.
        Dim config As String = File.ReadAllText(ServerFile("demo_config.xml"))
        ' The server now answers with an HTML page in place of a config.
        File.WriteAllText(ServerFile("demo_config.xml"), "<html><body>Down for maintenance</body></html>")
        Try
            DownloadProfiles()
        Finally
            File.WriteAllText(ServerFile("demo_config.xml"), config)
        End Try
        ' A page that is not a config must not overwrite the local one.
        Assert.Equal(config, File.ReadAllText(AppFile("zalmenia_config.xml")))
    End Sub

    <Fact>
    Public Sub ChoosingAProfileReplacesTheButtonsAndIsSaved()
        ' The seventh printed line onward lists the action buttons; choosing a profile replaces
        ' them instead of adding to them.
        Assert.Equal({"  New Ticket", "  Log Mail"}, Lines(fx.Run("click Support")).Skip(6))
        Assert.Equal({"  Assign Contact", "  Open Record"}, Lines(fx.Run("click Sales")).Skip(6))
        ' The latest choice is saved in csaddin.xml.
        Assert.Equal("Sales", Csaddin().SelectSingleNode("//Profile").InnerText)
    End Sub

    <Fact>
    Public Sub ButtonsFollowTheFolderAndTheSelection()
        ' Inbox as first shown leaves both Sales buttons disabled, Projects enables them, and
        ' selecting mail 1 in Inbox enables them again.
        Assert.Equal({"  Assign Contact (disabled)", "  Open Record (disabled)"}, Lines(fx.Run("folder Inbox")).Skip(6))
        Assert.Equal({"  Assign Contact", "  Open Record"}, Lines(fx.Run("folder Projects")).Skip(6))
        fx.Run("folder Inbox")
        Assert.Equal({"  Assign Contact", "  Open Record"}, Lines(fx.Run("select 1")).Skip(6))
    End Sub

    <Fact>
    Public Sub WithoutAnAccountOnlyContent2ButtonsStayEnabled()
        ' An empty shared user name means there is no account. Only Open Record stays enabled, and
        ' the name is restored afterwards for later tests.
        uname = ""
        Try
            Assert.Equal({"  Assign Contact (disabled)", "  Open Record"}, Lines(fx.Run("select 2")).Skip(6))
        Finally
            uname = "demo"
        End Try
    End Sub

    <Fact>
    Public Sub ActionButtonSendsTheSelectedMailThenOpensThePopUp()
        ' Clicking the action button sends the selected mail to the server first and then opens
        ' the pop-up.
        fx.Run("select 1")
        Dim request As Specialized.NameValueCollection = Popup("click Assign Contact")
        Dim folder As String = MailFolder("Inbox", 1)
        ' The mail's server folder holds the two detail scripts, the HTML body and each
        ' attachment.
        Assert.Equal({"atmt_details.php", "mail_details.php", "message.html", "notes.txt", "price_list.csv"}, Names(folder))
        ' Attachment names are joined with "^" in a PHP string.
        Assert.Contains("$atmnts='notes.txt^price_list.csv';", File.ReadAllText(Path.Combine(folder, "atmt_details.php")))
        Dim details As String = File.ReadAllText(Path.Combine(folder, "mail_details.php"))
        Assert.Contains("$email_to='bob.stone@zalmenia.example;ann.lee@zalmenia.example';", details)
        ' A quote inside an address is escaped with a backslash so that the PHP string stays
        ' valid.
        Assert.Contains("$email_cc='carol.diaz@client.example;dan.o\'neil@client.example';", details)
        ' email_rcpts holds only bob.stone, not every To or Cc address.
        Assert.Contains("$email_rcpts='bob.stone@zalmenia.example';", details)
        Assert.Contains("price list", File.ReadAllText(Path.Combine(folder, "message.html")))
        Assert.Equal(Path.GetFileName(folder), request("mailId"))
        ' The parameters are joined with "|" so that a single failure shows all values together; a
        ' missing parameter gives an empty field.
        Assert.Equal("1001|1|demo|jane.roe+quotes@client.example|Jane Roe|4711|0815|40|700|700", String.Join("|", {"apmid", "cntFlag", "uname", "email", "email_fname", "JBCID", "RECID", "frameWidth", "PHeight", "PWidth"}.Select(Function(n) request(n))))
        ' The subject arrives with its special characters replaced by the marker sequences shown,
        ' compared exactly as the server receives them.
        Assert.Equal("Quote *@*Q4@*@ $*^ 15@**$ $qt$rebate$qt$ for job @*$7", request("subj"))
    End Sub

    <Fact>
    Public Sub AMailAlreadyOnTheServerIsNotSentAgainFromItsMailWindow()
        ' A file is removed from the already uploaded folder so the test can tell whether the mail
        ' gets uploaded again.
        Dim folder As String = MailFolder("Inbox", 1)
        File.Delete(Path.Combine(folder, "price_list.csv"))
        ' Mail 1 is opened in its own window; clicking there must reuse the existing folder.
        fx.Run("open 1")
        Dim request As Specialized.NameValueCollection = Popup("click Assign Contact")
        fx.Run("close")
        Assert.Equal(Path.GetFileName(folder), request("mailId"))
        ' The file is still missing, so the mail was not sent a second time.
        Assert.DoesNotContain("price_list.csv", Names(folder))
    End Sub

    <Fact>
    Public Sub MailWindowsGetTheBarAndLoseItWhenClosed()
        ' Counted relative to the count before, so the check holds whatever earlier tests left
        ' registered.
        Dim before As Integer = InspectorHelperClass.InspectorsList.Count
        ' The mail window shows the bar with the menu, both profiles and the Sales buttons.
        Assert.Equal({"Mail window: Delivery dates", "  Zalmenia", "      Options", "      About", "      Sales", "      Support", "  Assign Contact", "  Open Record"}, Lines(fx.Run("open 2")))
        Dim window As Outlook.Inspector = Start.OutlookApp.ActiveInspector()
        Assert.Equal(before + 1, InspectorHelperClass.InspectorsList.Count)
        fx.Run("close")
        ' As with main windows, the bar goes away on close and the wrapper is removed.
        Assert.Null(window.CommandBars("Zalmenia Inc."))
        Assert.Equal(before, InspectorHelperClass.InspectorsList.Count)
    End Sub

    <Fact>
    Public Sub ActionButtonInAMailWindowSendsItsMailThenOpensThePopUp()
        ' Projects mail 1 is opened from its folder. Afterwards Inbox is shown again, which the
        ' following tests expect.
        fx.Run("folder Projects")
        fx.Run("open 1")
        Dim request As Specialized.NameValueCollection = Popup("click Assign Contact")
        fx.Run("close")
        fx.Run("folder Inbox")
        Dim folder As String = MailFolder("Projects", 1)
        ' It has no attachments, so only the three base files are there.
        Assert.Equal({"atmt_details.php", "mail_details.php", "message.html"}, Names(folder))
        Assert.Contains("$email_rcpts='bob.stone@zalmenia.example';", File.ReadAllText(Path.Combine(folder, "mail_details.php")))
        ' sname and email_fname both carry the sender name, with its ampersand intact after query
        ' parsing.
        Assert.Equal(Path.GetFileName(folder) & "|1001|1|ann.lee@zalmenia.example|Ann Lee & Co|Ann Lee & Co|North site plan", String.Join("|", {"mailId", "apmid", "cntFlag", "email", "sname", "email_fname", "subj"}.Select(Function(n) request(n))))
    End Sub

    <Fact>
    Public Sub AContent2ButtonOpensThePopUpWithoutSendingTheMail()
        ' Open Record passes the sender address and creates no server folder for mail 2.
        fx.Run("select 2")
        Dim request As Specialized.NameValueCollection = Popup("click Open Record")
        Assert.Equal("11|2|tom.baker@supplier.example", String.Join("|", {"apmid", "cntFlag", "emailid"}.Select(Function(n) request(n))))
        Assert.False(Directory.Exists(MailFolder("Inbox", 2)))
        ' With nothing selected it stays enabled, and opens the page without an address.
        fx.OnUi(Sub() Start.OutlookApp.ActiveExplorer().ClearSelection())
        ' Select calls Popup once per name, so this clicks three times and reads one parameter
        ' from each pop-up; every emailid is empty.
        Assert.Equal("11|2|", String.Join("|", {"apmid", "cntFlag", "emailid"}.Select(Function(n) Popup("click Open Record")(n))))
    End Sub

    <Fact>
    Public Sub ANonDeliveryReportIsRefusedInBothWindows()
        ' Mail 3 is a non-delivery report, and both the main-window click and the mail-window
        ' click must be refused.
        Dim before As Integer = Popups().Length
        fx.Run("select 3")
        fx.Run("click Assign Contact")
        fx.Run("open 3")
        fx.Run("click Assign Contact")
        fx.Run("close")
        ' The refusal message appears once for each click.
        Assert.Equal(2, fx.Messages.Where(Function(m) m = "Processing this email is not allowed. This is not standard email message.").Count())
        Assert.False(Directory.Exists(MailFolder("Inbox", 3)))
        ' A second's wait gives any stray request time to arrive before the count is compared.
        Threading.Thread.Sleep(1000)
        Assert.Equal(before, Popups().Length)
    End Sub

    <Fact>
    Public Sub ReadXmlTakesTheChosenProfileOrAllProfilesAndRestoresAMissingConfig()
        ' Both files are saved here and written back in Finally, so later tests see the original
        ' settings and config.
        Dim saved As XmlDocument = Csaddin()
        Dim config As String = File.ReadAllText(AppFile("zalmenia_config.xml"))
        Try
            ' No profile chosen: the profiles themselves, and the page path is read all the same.
            Dim doc As XmlDocument = Csaddin()
            doc.SelectSingleNode("//Profile").InnerText = ""
            doc.SelectSingleNode("//URL").InnerText = "https://" & url
            doc.Save(AppFile("csaddin.xml"))
            ' Both wrappers' ReadXml run under the same conditions, and the shared fields are
            ' cleared first so each result comes from that call alone.
            For Each read As Func(Of Boolean) In New Func(Of Boolean)() {AddressOf ExplorerColWrapper.ReadXml, AddressOf InspectorWrapper.ReadXml}
                strUrlFromXml = Nothing
                uname = Nothing
                strUrl = Nothing
                sec_soket = Nothing
                Assert.True(read())
                ' Expected, joined with "|": the page path from the config, the saved user, the
                ' address without its scheme, and sec_soket 0.
                Assert.Equal("/zalmenia/outlook/email_in.php?|demo|" & url & "|0", strUrlFromXml & "|" & uname & "|" & strUrl & "|" & sec_soket)
            Next
            ' With no profile chosen, the node list is the two profile elements.
            Assert.Equal({"profile", "profile"}, ExplorerColWrapper.GetNodeList.Cast(Of XmlNode).Select(Function(n) n.Name))
            ' A chosen profile: its buttons.
            doc.SelectSingleNode("//Profile").InnerText = "Support"
            doc.Save(AppFile("csaddin.xml"))
            ExplorerColWrapper.ReadXml()
            ' With Support chosen, the node list is that profile's buttons.
            Assert.Equal({"New Ticket", "Log Mail"}, ExplorerColWrapper.GetNodeList.Cast(Of XmlNode).Select(Function(n) n.Attributes("label").Value))
            ' A missing config: the default is restored from the add-in's folder.
            File.Delete(AppFile("zalmenia_config.xml"))
            ' Run on the UI thread because it shows a message box that Host must answer.
            fx.OnUi(Sub() ExplorerColWrapper.ReadXml())
            Assert.Equal(File.ReadAllText(AppPath & "zalmenia_config.xml"), File.ReadAllText(AppFile("zalmenia_config.xml")))
            ' Restoring the default is reported in a message box that starts with this text.
            Assert.StartsWith("Technical problem occured.", fx.Messages.Last())
        Finally
            saved.Save(AppFile("csaddin.xml"))
            File.WriteAllText(AppFile("zalmenia_config.xml"), config)
            ' Read again so the shared fields match the restored files.
            ExplorerColWrapper.ReadXml()
        End Try
    End Sub

    <Fact>
    Public Sub EncryptedTextComesBackOnlyWithTheSameKey()
        ' & and < are included to check that characters special in XML survive the round trip.
        Dim secret As String = Encrypt("demo123 & <x>", Key)
        Assert.DoesNotContain("demo123", secret)
        Assert.Equal("demo123 & <x>", Decrypt(secret, Key))
        ' With another key, decryption either throws or returns different text; in both cases the
        ' plaintext must not come back.
        Dim other As String = Nothing
        Try
            other = Decrypt(secret, "another key")
        Catch ex As Security.Cryptography.CryptographicException
        End Try
        Assert.NotEqual("demo123 & <x>", other)
    End Sub

    <Fact>
    Public Sub KillExplAndKillInspRemoveOnlyTheSameWrapper()
        Dim helper As ExplorerHelperClass = Start.AddIn.myApplicationWrapper.allExplorerHelper
        fx.OnUi(Sub()
                    Start.Run("window")
                    ' The newest main window has the highest key, and keys are integers stored as
                    ' strings.
                    Dim explorer As ExplorerColWrapper = RegisteredExplorers()(RegisteredExplorers().keys.Cast(Of String).Max(Function(k) CInt(k)))
                    ' Passing a different wrapper under the same key leaves the entry in place;
                    ' only the registered wrapper removes it.
                    helper.KillExpl(explorer.Key, New ExplorerColWrapper)
                    Assert.Same(explorer, RegisteredExplorers()(explorer.Key))
                    helper.KillExpl(explorer.Key, explorer)
                    Assert.DoesNotContain(CStr(explorer.Key), RegisteredExplorers().keys.Cast(Of String))
                    Start.Run("close")
                    Start.Run("open 1")
                    ' The same check for mail windows, using InspectorsList.
                    Dim inspector As InspectorWrapper = InspectorHelperClass.InspectorsList(InspectorHelperClass.InspectorsList.keys.Cast(Of String).Max(Function(k) CInt(k)))
                    helper.allInspHelper.KillInsp(inspector.Key, New InspectorWrapper)
                    Assert.Same(inspector, InspectorHelperClass.InspectorsList(inspector.Key))
                    helper.allInspHelper.KillInsp(inspector.Key, inspector)
                    Assert.DoesNotContain(CStr(inspector.Key), InspectorHelperClass.InspectorsList.keys.Cast(Of String))
                    Start.Run("close")
                End Sub)
    End Sub

    ''' <summary>
    ''' Opens About, records its title and the Label5 text, optionally presses another button, then
    ''' closes it with OK; returns what was recorded.
    ''' </summary>
    Private Function About(ByVal button As String) As String()
        Dim shown As String() = Nothing
        fx.Run("click About", Function(f)
                                  If Not TypeOf f Is ZalmeniaAbout Then Return False
                                  shown = {f.Text, f.Controls.Find("Label5", True)(0).Text}
                                  If button IsNot Nothing Then Host.Press(f, button)
                                  Return Host.Press(f, "OKButton")
                              End Function)
        Return shown
    End Function

    <Fact>
    Public Sub AboutShowsTitleAndVersion()
        Dim assembly As AssemblyName = GetType(ThisAddIn).Assembly.GetName()
        ' The title is "About " followed by the assembly name, and Label5 shows the assembly
        ' version.
        Assert.Equal({"About " & assembly.Name, assembly.Version.ToString()}, About(Nothing))
    End Sub

    <Fact>
    Public Sub SendLogMailsTheTraceToSupport()
        About("Send_log")
        Dim sent As Outlook.MAPIFolder = Start.OutlookApp.Session.Folders.Find(Function(f) f.Name = "Sent Items")
        ' Items is one-based, so Count points to the newest sent mail.
        Dim mail As Outlook.MailItem = sent.Items.Item(sent.Items.Count)
        Assert.Equal("support@vendor.example|Zalmenia Plug-in Log|ZalmeniaTrace.txt", mail.To & "|" & mail.Subject & "|" & mail.Attachments.Item(1).FileName)
        ' The mailbox copy keeps each sent item's attachment in a numbered folder, and the trace
        ' file is checked there.
        Assert.Contains("Add in started", File.ReadAllText(Path.Combine(Host.Root, "mailbox/Sent Items/1/ZalmeniaTrace.txt")))
        Assert.StartsWith("Log file sent to Zalmenia Team.", fx.Messages.Last())
    End Sub

    <Fact>
    Public Sub CheckForUpdatesSaysUpToDateOrDownloadsTheInstaller()
        ' With the server version equal to the running version, no update is offered.
        File.WriteAllText(ServerFile("downloads/Version.txt"), GetType(ThisAddIn).Assembly.GetName().Version.ToString())
        About("Version")
        Assert.Equal("Your add-in is upto date", fx.Messages.Last())
        ' A locale that writes decimals with a comma.
        ' (The UI thread runs the test's calls with the test's culture.)
        Dim culture As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        ' fr-FR writes decimals with a comma, and the version check must still find the add-in up
        ' to date.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("fr-FR")
        Try
            About("Version")
        Finally
            Globalization.CultureInfo.CurrentCulture = culture
        End Try
        Assert.Equal("Your add-in is upto date", fx.Messages.Last())
        ' A higher version makes the add-in download the installer into Temp as ZalmeniaSetup.msi.
        File.WriteAllText(ServerFile("downloads/Version.txt"), "9.9.0.0")
        About("Version")
        Assert.Equal(File.ReadAllText(ServerFile("downloads/ZalmeniaTest4.msi")), File.ReadAllText(Path.Combine(Host.Temp, "ZalmeniaSetup.msi")))
        ' No Windows Installer here to start it; nor a version file when the server fails.
        Assert.StartsWith("Couldn't update the add-in.", fx.Messages.Last())
        File.Delete(ServerFile("downloads/Version.txt"))
        ' The index of the first new message, so this run's first box is checked and not its last.
        Dim shown As Integer = fx.Messages.Count
        About("Version")
        Assert.StartsWith("Couldn't update the add-in.", fx.Messages(shown))
    End Sub

    <Fact>
    Public Sub ShutdownRemovesTheTempFolderAndQuitReleasesTheWrappers()
        ' The final test: quitting ends the shared session.
        fx.Run("quit")
        Assert.False(Directory.Exists(Host.Temp))
        ' The trace ends with the shutdown line.
        Assert.EndsWith("Add in Ended", File.ReadAllText(AppFile("ZalmeniaTrace.txt")).TrimEnd())
        ' Quitting sets the explorer helper to Nothing.
        Assert.Null(Start.AddIn.myApplicationWrapper.allExplorerHelper)
    End Sub
End Class
