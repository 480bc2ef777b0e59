' Shows a web page in an embedded browser, or, while the shared DownloadXmlFile flag is 1, fetches
' a config document and saves it to disk. The flag chooses the mode: Load navigates to the
' redirect URL only when it is 0, NavToXmlPage starts a download, and DocumentCompleted checks the
' loaded text and writes the file.
Imports System.IO

Public Class cb

    Dim strRedirectToUrl As String

    Public WriteOnly Property RedirectToUrl() As String
        Set(ByVal value As String)
            ' Every occurrence is replaced, so ".../email_in?id=5" becomes ".../olpopup?id=5".
            strRedirectToUrl = value.Replace("email_in", "olpopup")
        End Set
    End Property

    Private Sub cb_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            If DownloadXmlFile = 0 Then
                WebBrowser1.Navigate(strRedirectToUrl)
            End If
        Catch ex As Exception
            Addtrace("Error in CB Load: " & ex.Message & ex.StackTrace)
        End Try
    End Sub

    Public Sub NavToXmlPage(ByVal navStr As String)
        Try
            Me.Text = "Downloading config file..."
            WebBrowser1.Navigate(navStr)
        Catch ex As Exception
            Addtrace("Error in NavToXmlPage in CB: " & ex.Message)
        End Try
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub WebBrowser1_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles WebBrowser1.Disposed
        ' Clears download mode when the browser goes away, so a later Load navigates normally.
        If DownloadXmlFile = 1 Then
            DownloadXmlFile = 0
        End If
    End Sub

    Private Sub WebBrowser1_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles WebBrowser1.DocumentCompleted
        Try
            If DownloadXmlFile = 1 Then
                Dim strText As String
                Dim str1 As String
                str1 = WebBrowser1.Document.All(0).InnerText.Trim()
                ' Keeps at most 8 characters, the length of "<config>", so shorter text cannot
                ' throw in Substring.
                strText = If(str1.Length >= 8, str1.Substring(0, 8), str1)

                If strText = "<config>" Then
                    ' File.Create overwrites any earlier file, and the whole DocumentText is
                    ' saved, not the trimmed text that was checked.
                    Using fs As FileStream = File.Create(CUAppDATA & "\Zalmenia\zalmenia_config.xml")
                        Using sw As New StreamWriter(fs)
                            sw.Write(WebBrowser1.DocumentText)
                            sw.Close()
                        End Using
                        fs.Close()
                    End Using

                    MsgBox("Outlook Profiles downloaded successfully.", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "Zalmenia")
                    Me.Dispose()
                End If
                ' Reached whether or not the page matched, so a non-config page also ends download
                ' mode.
                DownloadXmlFile = 0

            End If
        Catch ex As Exception
            MessageBox.Show("Error occured while updating configuraton file." & vbNewLine & ex.Message & vbNewLine & ex.StackTrace, "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Addtrace("ERR_DOC_CMPLT (CB): " & ex.Message)
        End Try
    End Sub
End Class
