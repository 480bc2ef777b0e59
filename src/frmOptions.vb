Imports Microsoft.Office.Interop
Imports System.Xml
Imports System.Random
Imports System.Security.Cryptography
Imports System.Net


''' <summary>
''' Options dialog. It shows the saved settings from csaddin.xml, checks the credentials against the
''' server before saving them, and fills ComboBox1 with profile names from the downloaded
''' zalmenia_config.xml.
''' </summary>
Public Class frmOptions
    ''' <summary>
    ''' Set to 1 after a download request so that the next click on ComboBox1 rebuilds the profile
    ''' list; ComboBox1_Click sets it back to 0 once the list is rebuilt.
    ''' </summary>
    Dim populate As Integer = 0
    Public myarr() As String


    ''' <summary>
    ''' The index defaults are set first, then the saved values override them. If any of the
    ''' elements read below is missing, SelectSingleNode gives Nothing and reading InnerText throws.
    ''' Control then goes to the Catch, and every field after that point keeps its default.
    ''' </summary>
    Private Sub frmOptions_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            'Setting Default value of popup frame width , height and the content to initial values i.

            Me.frameWidthCombo.SelectedIndex = 2
            Me.popupHeightCombo.SelectedIndex = 6
            Me.popupWidthCombo.SelectedIndex = 6
            Dim doc1 As XmlDocument = New XmlDocument
            If System.IO.File.Exists(CUAppDATA & "\Zalmenia\csaddin.xml") Then
                doc1.Load(CUAppDATA & "\Zalmenia\csaddin.xml")

                If doc1.SelectSingleNode("//user").InnerText <> "" Then
                    ' User, Password and CompanyID are stored encrypted with the same key that
                    ' OK_Button_Click passes to Encrypt. URL and the size and profile values are
                    ' stored as plain text.
                    txtUserName.Text = Decrypt(doc1.SelectSingleNode("//user").InnerText, "ENCRYPTION_KEY_PLACEHOLDER")
                End If

                If doc1.SelectSingleNode("//Password").InnerText <> "" Then
                    txtPassword.Text = Decrypt(doc1.SelectSingleNode("//Password").InnerText, "ENCRYPTION_KEY_PLACEHOLDER")

                End If

                If doc1.SelectSingleNode("//CompanyID").InnerText <> "" Then
                    txtCompanyID.Text = Decrypt(doc1.SelectSingleNode("//CompanyID").InnerText, "ENCRYPTION_KEY_PLACEHOLDER")

                End If

                If doc1.SelectSingleNode("//URL").InnerText <> "" Then
                    txtZalmeniaURL.Text = doc1.SelectSingleNode("//URL").InnerText
                End If

                ' Initializing popup frame width to static value "20" if it is null
                If doc1.SelectSingleNode("//FrameWidth").InnerText <> "" Then
                    frameWidthCombo.SelectedItem = doc1.SelectSingleNode("//FrameWidth").InnerText
                Else
                    ' The default is written only into the in-memory document, which is not saved
                    ' here. The combo keeps the index chosen at the top of this method.
                    doc1.SelectSingleNode("//FrameWidth").InnerText = "20"

                End If

                ' Initializing popup height to static value "800" if it is null
                If doc1.SelectSingleNode("//PopupHeight").InnerText <> "" Then
                    popupHeightCombo.SelectedItem = doc1.SelectSingleNode("//PopupHeight").InnerText
                Else
                    doc1.SelectSingleNode("//PopupHeight").InnerText = "800"

                End If

                ' Initializing popup width to static value "800" if it is null
                If doc1.SelectSingleNode("//PopupWidth").InnerText <> "" Then
                    popupWidthCombo.SelectedItem = doc1.SelectSingleNode("//PopupWidth").InnerText
                Else
                    doc1.SelectSingleNode("//PopupWidth").InnerText = "800"
                End If

                ' The profile list has to be filled before the saved Profile is selected below,
                ' because SelectedItem can only match an item that is already in ComboBox1.
                If System.IO.File.Exists(CUAppDATA & "\Zalmenia\zalmenia_config.xml") Then
                    Call PopulateProfiles()
                End If

                If doc1.SelectSingleNode("//Profile").InnerText <> "" Then
                    ComboBox1.SelectedItem = doc1.SelectSingleNode("//Profile").InnerText
                End If
            End If
            ' Only the disabling of DownloadProfilesBtn happens here. It is enabled again by
            ' ValidateOptionsForm or after a successful OK.
            If txtUserName.Text <> "" AndAlso txtPassword.Text <> "" AndAlso txtCompanyID.Text <> "" AndAlso txtZalmeniaURL.Text <> "" Then
                ComboBox1.Enabled = True
            Else
                DownloadProfilesBtn.Enabled = False
                ComboBox1.Enabled = False
            End If
            doc1 = Nothing


        Catch ex As Exception
            Addtrace("Exception while getting values for option from registry - " & ex.Message)
            MsgBox("Exception while getting values for option from XML File - ", MsgBoxStyle.Critical Or MsgBoxStyle.SystemModal)
        End Try
    End Sub


    ''' <summary>
    ''' The credentials are checked on the server first. Nothing is written unless CheckUser returns
    ''' True.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        If CheckUser() = True Then

            ' This passes when at least one of the three size combos has a non-empty selected
            ' item. Each selected item is then converted to Integer by late binding.
            If frameWidthCombo.SelectedItem <> "" OrElse popupHeightCombo.SelectedItem <> "" OrElse popupWidthCombo.SelectedItem <> "" Then
                Dim selFrameWidth As Integer = frameWidthCombo.SelectedItem
                Dim popupHeight As Integer = popupHeightCombo.SelectedItem
                Dim popupWidth As Integer = popupWidthCombo.SelectedItem

                Dim doc1 As XmlDocument = New XmlDocument

                Try
                    ' The folder is created when it is missing, so that doc1.Save below has a
                    ' target directory.
                    If My.Computer.FileSystem.DirectoryExists(CUAppDATA & "\Zalmenia") = False Then
                        My.Computer.FileSystem.CreateDirectory(CUAppDATA & "\Zalmenia")
                    End If

                    ' The file is rebuilt from scratch on every save, so only the eight elements
                    ' appended below survive. Load finds each one with a "//name" query, so their
                    ' order does not matter when reading.
                    doc1.LoadXml("<userdata> </userdata>")

                    ' Creating the user credential
                    Dim ND_uname As XmlNode = doc1.CreateNode(XmlNodeType.Element, "user", "")
                    ND_uname.InnerText = Encrypt(txtUserName.Text, "ENCRYPTION_KEY_PLACEHOLDER")

                    Dim ND_pwd As XmlNode = doc1.CreateNode(XmlNodeType.Element, "Password", "")
                    ND_pwd.InnerText = Encrypt(txtPassword.Text, "ENCRYPTION_KEY_PLACEHOLDER")

                    Dim ND_CmpID As XmlNode = doc1.CreateNode(XmlNodeType.Element, "CompanyID", "")
                    ND_CmpID.InnerText = Encrypt(txtCompanyID.Text, "ENCRYPTION_KEY_PLACEHOLDER")

                    Dim ND_Urlst As XmlNode = doc1.CreateNode(XmlNodeType.Element, "URL", "")
                    ND_Urlst.InnerText = txtZalmeniaURL.Text

                    Dim ND_Profile As XmlNode = doc1.CreateNode(XmlNodeType.Element, "Profile", "")
                    ' When nothing is selected, Profile is saved empty. Load then skips selecting
                    ' a profile because it tests for empty text.
                    If ComboBox1.Items.Count > 0 And ComboBox1.SelectedIndex >= 0 Then
                        ND_Profile.InnerText = ComboBox1.SelectedItem
                    End If


                    Dim ND_FrameWidth As XmlNode = doc1.CreateNode(XmlNodeType.Element, "FrameWidth", "")
                    ND_FrameWidth.InnerText = frameWidthCombo.SelectedItem

                    Dim ND_PopupHeight As XmlNode = doc1.CreateNode(XmlNodeType.Element, "PopupHeight", "")
                    ND_PopupHeight.InnerText = popupHeightCombo.SelectedItem

                    Dim ND_Popupwidth As XmlNode = doc1.CreateNode(XmlNodeType.Element, "PopupWidth", "")
                    ND_Popupwidth.InnerText = popupWidthCombo.SelectedItem

                    Dim eElmNode As XmlElement = doc1.DocumentElement
                    eElmNode.AppendChild(ND_uname)
                    eElmNode.AppendChild(ND_pwd)
                    eElmNode.AppendChild(ND_CmpID)
                    eElmNode.AppendChild(ND_Urlst)
                    eElmNode.AppendChild(ND_Profile)
                    eElmNode.AppendChild(ND_FrameWidth)
                    eElmNode.AppendChild(ND_PopupHeight)
                    eElmNode.AppendChild(ND_Popupwidth)
                    doc1.Save(CUAppDATA & "\Zalmenia\csaddin.xml")

                    DownloadProfilesBtn.Enabled = True

                    ' The shared variables receive the plain values from the text boxes, not the
                    ' encrypted text that was written to the file.
                    uname = txtUserName.Text
                    pkey = txtPassword.Text
                    cmpcd = txtCompanyID.Text
                    FrameWidth = frameWidthCombo.SelectedItem
                    CFD = 1
                    PHeight = popupHeightCombo.SelectedItem
                    PWidth = popupWidthCombo.SelectedItem

                    ' Setting DialogResult lets a caller that used ShowDialog see OK. Close ends
                    ' the form either way.
                    Me.DialogResult = DialogResult.OK
                    Me.Close()

                Catch ex As Exception
                    Addtrace("Exception while saving user credentials in XML File(OK BUTTON) - " & ex.Message)
                    MsgBox("Exception while saving the user credentials" & ex.StackTrace)
                Finally
                    doc1 = Nothing
                End Try


            Else
                MsgBox("Please enter valid values in Pop-up Settings", , "Zalmenia")
            End If
        Else
            MessageBox.Show("Please enter valid credentials", "Zalmenia")
        End If
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' The server check runs first. Then all four text boxes must be non-empty; if any one is
    ''' empty, control falls through to the message after the nested Ifs.
    ''' </summary>
    Private Sub DownloadProfilesBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DownloadProfilesBtn.Click
        If CheckUser() = True Then
            If txtUserName.Text <> "" Then
                If txtPassword.Text <> "" Then
                    If txtCompanyID.Text <> "" Then
                        If txtZalmeniaURL.Text <> "" Then

                            uname = txtUserName.Text
                            pkey = txtPassword.Text
                            cmpcd = txtCompanyID.Text

                            Dim strPath As String = ""
                            Try
                                Try
                                    ' strUrl was just set by CheckUser from the URL box, with the
                                    ' scheme removed. strUrlFromXml is appended straight after the
                                    ' host, and "emode=XML" follows it with no separator. So
                                    ' strUrlFromXml must carry the path and end where query
                                    ' parameters can begin.
                                    If strUrl = ("") OrElse strUrlFromXml = ("") Then
                                        MessageBox.Show("Please provide valid login credentials in Options")
                                        Exit Sub
                                    Else
                                        ' The scheme depends on sec_soket. Each credential is
                                        ' URL-encoded so that characters such as "&" or spaces in
                                        ' the password cannot split the query string.
                                        strPath = If(sec_soket = "1", "https://", "http://") & strUrl & strUrlFromXml & "emode=XML&cmpcd=" & WebUtility.UrlEncode(cmpcd) & "&uname=" & WebUtility.UrlEncode(uname) & "&pkey=" & WebUtility.UrlEncode(pkey) & "&olk_profile=1"
                                        DownloadXmlFile = 1
                                        Dim DwnPop As New cb
                                        DwnPop.NavToXmlPage(strPath)
                                        DwnPop.Show()
                                        DwnPop.Visible = False
                                        CFD = 1
                                    End If
                                Catch ex As Exception
                                    MessageBox.Show("Error occured while downloading XML file . ")
                                    ' Before the URL is logged, the encoded password parameter is
                                    ' replaced with "***".
                                    Addtrace("ConfDwnld URL : " & strPath.Replace("&pkey=" & WebUtility.UrlEncode(pkey), "&pkey=***"))
                                    Addtrace("Error occured while downloading XML file - " & ex.Message)
                                    Exit Sub
                                End Try
                            Finally
                            End Try
                            ' The list is not reloaded here. The next click on ComboBox1 clears it
                            ' and reads it again from the config file.
                            populate = 1

                            ' Leaves the method so that the failure message below is shown only
                            ' when a field was empty.
                            Exit Sub
                        End If
                    End If
                End If
            End If
            MessageBox.Show("Please provide valid credentials and try again")
        Else
            MessageBox.Show("Please Enter valid Credentials.", "Zalmenia")
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Items are appended without clearing the list first. ComboBox1_Click clears the list before
    ''' calling this, and Load calls it while the list is still empty.
    ''' </summary>
    Public Sub PopulateProfiles()
        Dim oXML As XmlDocument
        If System.IO.File.Exists(CUAppDATA & "\Zalmenia\zalmenia_config.xml") Then
            oXML = New XmlDocument()
            Dim oNodes As XmlNodeList
            Dim oNode As XmlNode
            Try
                oXML.Load(CUAppDATA + "\Zalmenia\zalmenia_config.xml")
                ' Only profile elements that sit directly under an outlookProfiles element are
                ' read.
                oNodes = oXML.SelectNodes("//outlookProfiles/profile")
                For Each oNode In oNodes
                    ' Profile elements with no child nodes are skipped.
                    If oNode.ChildNodes.Count > 0 Then
                        ' The value is taken from the second attribute by position, not by name. A
                        ' profile with fewer than two attributes throws, which lands in the Catch.
                        ' The loop then stops, and the items added so far stay in the list.
                        ComboBox1.Items.Add(oNode.Attributes(1).Value)
                    End If
                Next
                ' Returns so that the disabling at the end is reached only when the file does not
                ' exist. The Finally block still runs.
                Exit Sub
            Catch ex As Exception
                MessageBox.Show("Couldn't populate profiles." + vbNewLine + ex.Message, "Zalmenia")
                Addtrace("ERR_POPULATE_PROFILES: " & ex.Message)
                Exit Sub
            Finally
                oXML = Nothing
            End Try
        End If
        ComboBox1.Enabled = False
    End Sub

    ''' <summary>
    ''' Limits a text box to three characters of digits and backspace. Under three characters,
    ''' digits and backspace are accepted. At three or more, every key except backspace is
    ''' swallowed. For example, with "80" in the box, "0" is accepted to give "800", and a further
    ''' "1" is rejected.
    ''' </summary>
    Private Sub AllowOnlyNumbers(ByVal sender As Object, ByVal e As KeyPressEventArgs)


        ' sender is late-bound, so this needs a control that has a Text property.
        If sender.Text.Length < 3 Then
            ' Char.IsNumber accepts any Unicode numeric character, not only 0 to 9.
            If Char.IsNumber(e.KeyChar) Or e.KeyChar = vbBack Then
                e.Handled = False
            Else
                e.Handled = True
            End If
        Else
            If e.KeyChar <> vbBack Then
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Both controls are enabled only when all four text boxes are non-empty. Otherwise both are
    ''' disabled.
    ''' </summary>
    Private Sub ValidateOptionsForm()
        If txtZalmeniaURL.Text <> "" Then
            If txtUserName.Text <> "" Then
                If txtPassword.Text <> "" Then
                    If txtCompanyID.Text <> "" Then
                        DownloadProfilesBtn.Enabled = True
                        ComboBox1.Enabled = True
                        Exit Sub
                    End If
                End If
            End If
        End If

        DownloadProfilesBtn.Enabled = False
        ComboBox1.Enabled = False
    End Sub

    ''' <summary>
    ''' KeyUp and MouseUp on each of the four text boxes rerun ValidateOptionsForm, so the two
    ''' controls follow the current text.
    ''' </summary>
    Private Sub txtUserName_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtUserName.MouseUp
        Call ValidateOptionsForm()
    End Sub

    Private Sub txtUserName_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtUserName.KeyUp
        Call ValidateOptionsForm()
    End Sub

    Private Sub txtPassword_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtPassword.MouseUp
        Call ValidateOptionsForm()
    End Sub

    Private Sub txtPassword_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtPassword.KeyUp
        Call ValidateOptionsForm()
    End Sub

    Private Sub txtCompanyID_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtCompanyID.MouseUp
        Call ValidateOptionsForm()
    End Sub

    Private Sub txtCompanyID_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtCompanyID.KeyUp
        Call ValidateOptionsForm()
    End Sub

    Private Sub txtZalmeniaURL_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtZalmeniaURL.MouseUp
        Call ValidateOptionsForm()
    End Sub

    Private Sub txtZalmeniaURL_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtZalmeniaURL.KeyUp
        Call ValidateOptionsForm()
    End Sub

    ''' <summary>
    ''' The list is rebuilt only once after each download request. Later clicks leave it as it is
    ''' until populate is set to 1 again.
    ''' </summary>
    Private Sub ComboBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.Click
        If populate = 1 Then
            ComboBox1.Items.Clear()
            Call PopulateProfiles()
            populate = 0
            If ComboBox1.Items.Count > 0 Then
                ' Selects the first profile after a reload, so that OK saves a profile without the
                ' user picking one.
                ComboBox1.SelectedIndex = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the server replies with exactly "1". Any other reply, or any
    ''' exception during the request, gives False. It also sets the shared strUrl, which
    ''' DownloadProfilesBtn_Click then uses.
    ''' </summary>
    Function CheckUser() As Boolean
        Dim str As String = ""
        Dim WConn As WebClient = New WebClient
        Dim strPath = ""

        strUrl = txtZalmeniaURL.Text
        If strUrl.Length > 7 Then
            If (strUrl.Substring(0, 7) = "http://") Then
                strUrl = strUrl.Substring(7, strUrl.Length - 7)
            ElseIf strUrl.StartsWith("https://") Then
                strUrl = strUrl.Substring(8)
            End If
        End If

        Try
            ' Same URL-encoding as the download request, but the password goes in "okey" and the
            ' user in "user".
            strPath = If(sec_soket = "1", "https://", "http://") & strUrl & "/zalmenia/outlook/file_upload.php?accountCheck=1&userAccount=1&user=" & WebUtility.UrlEncode(txtUserName.Text) & "&okey=" & WebUtility.UrlEncode(txtPassword.Text) & "&cmpcd=" & WebUtility.UrlEncode(txtCompanyID.Text)
            WConn.Headers.Add("Content-Type", "text/html")
            str = WConn.DownloadString(strPath)
        Catch ex As Exception
            Addtrace("Output from CheckUser: " & str)
            Addtrace("Error in ChkUsr: " & ex.Message & ex.StackTrace)
            Return False
        Finally
            WConn.Dispose()
        End Try
        ' The comparison is exact, so a reply such as "1" followed by a newline counts as a
        ' failure.
        If str = "1" Then
            Return True

        Else
            Return False

        End If

    End Function
End Class
