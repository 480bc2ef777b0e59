Imports Microsoft.Office.Interop

Public NotInheritable Class ZalmeniaAbout

  Private Sub ZalmeniaAbout_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    ' Initialize the AboutBox to display the product information from the assembly information.
    ' Change assembly information settings for your application through either:
    ' - Project->Properties->Application->Assembly Information
    ' - AssemblyInfo.vb
    Me.Text = String.Format("About {0}", If(My.Application.Info.Title <> "", My.Application.Info.Title, System.IO.Path.GetFileNameWithoutExtension(My.Application.Info.AssemblyName)))
    Me.Label5.Text = My.Application.Info.Version.ToString
  End Sub

  Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
    Me.Close()
  End Sub

  Private Sub TableLayoutPanel_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs)

  End Sub

  Private Sub Send_log_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Send_log.Click
    ' The button stays disabled while the mail is built and sent, to stop repeat clicks; the
    ' Finally block re-enables it on every path that enters the Try, including the Exit Sub taken
    ' when the user declines a resend.
    Send_log.Enabled = False
    Dim stOutlk As New Outlook.Application
    Try
      Dim logfile As String
      Dim myMailItem As Outlook.MailItem


      logfile = CUAppDATA & "\Zalmenia\ZalmeniaTrace.txt"

      ' logSent is set only after Send returns, so this confirmation appears only after an earlier
      ' successful send.
      If logSent = True Then
        Dim res As DialogResult
        res = MessageBox.Show("You just sent the log file." & vbCrLf & "Do you want to send it again?", "Zalmenia", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If res = DialogResult.No Then
          Exit Sub
        End If
      End If

      ' Without a trace file no mail is created; the user is only told that no log exists.
      If System.IO.File.Exists(logfile) Then
        MessageBox.Show("A pop-up will be shown saying that other program is trying to send a mail on your behalf. Please click on Allow to send the Log file to Zalmenia.", "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Information)

        ' The mail goes out through the user's Outlook profile, and the trace file is attached by
        ' its path.
        myMailItem = stOutlk.CreateItem(Outlook.OlItemType.olMailItem)
        myMailItem.Subject = "Zalmenia Plug-in Log"
        Dim bodyText As String = "Hi" & vbCrLf & "Please find the attached log file after this mail."
        myMailItem.Body = bodyText
        myMailItem.To = "support@vendor.example"
        myMailItem.Attachments.Add(logfile)
        myMailItem.Send()
        logSent = True
        MessageBox.Show("Log file sent to Zalmenia Team." & vbCrLf & "We will get back to you ASAP. Thank you!", "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Information)
      Else
        MessageBox.Show("Sorry, No log exists.", "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Information)
      End If
    Catch ex As Exception
      ' Any failure while creating, attaching or sending ends up here: the user is given the file
      ' path to send by hand, and the error is recorded with Addtrace.
      MessageBox.Show("Couldn't send the log file from your Outlook. Please send it manually from the following path." & vbCrLf & CUAppDATA & "\Zalmenia\ZalmeniaTrace.txt", "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Error)
      Addtrace("Error while sending trace file - " & ex.Message)
    Finally
      Send_log.Enabled = True
    End Try
  End Sub

  Private Sub Version_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Version.Click
    Dim latest As System.Version
    Dim current As System.Version
    Dim WebClient As New System.Net.WebClient
    Dim currentText As String
    Dim latestText As String
    Dim versionUrl As String
    Try
      currentText = My.Application.Info.Version.ToString
      versionUrl = "http://updates.example/support/downloads/Version.txt"
      ' Removes any version.txt left from an earlier check before a fresh copy is downloaded into
      ' the temp folder.
      If System.IO.File.Exists(tmpFldr & "\Zalmenia\version.txt") Then
        System.IO.File.Delete(tmpFldr & "\Zalmenia\version.txt")
      End If
      WebClient.DownloadFile(versionUrl, tmpFldr & "\Zalmenia\version.txt")
      latestText = System.IO.File.ReadAllText(tmpFldr & "\Zalmenia\version.txt")
      ' Trim strips trailing whitespace or a newline in the downloaded text, which would otherwise
      ' make the Version constructor throw; malformed text still throws and is reported by the
      ' Catch.
      latest = New System.Version(latestText.Trim)
      current = New System.Version(currentText)

      If latest > current Then
        Dim ConfirmDialog As DialogResult
        ConfirmDialog = MessageBox.Show("There is an update available for the add-in." & vbCrLf & "Do you want to install it?", "Zalmenia", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        If ConfirmDialog = DialogResult.Yes Then
          Dim url As String = "http://updates.example/support/downloads/ZalmeniaTest4.msi"
          WebClient.DownloadFile(url, tmpFldr & "\Zalmenia\ZalmeniaSetup.msi")
          ' Process.Start opens the .msi through its file association and returns at once, without
          ' waiting for the install.
          System.Diagnostics.Process.Start(tmpFldr & "\Zalmenia\ZalmeniaSetup.msi")
        End If
      Else
        MessageBox.Show("Your add-in is upto date", "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Information)
      End If
      ' The file is deleted only on the success path; a copy left after an error is cleared by the
      ' delete before the next download.
      If System.IO.File.Exists(tmpFldr & "\Zalmenia\version.txt") Then
        System.IO.File.Delete(tmpFldr & "\Zalmenia\version.txt")
      End If
    Catch ex As Exception
      MessageBox.Show("Couldn't update the add-in." & vbCrLf & ex.Message, "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Error)
      Addtrace("Error while checking for updates - " & ex.Message)
    Finally
      WebClient.Dispose()
    End Try
  End Sub
End Class
