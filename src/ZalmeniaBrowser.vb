Public Class ZalmeniaBrowser
    Dim progress As theProgress
    Dim progressThread As System.Threading.Thread = Nothing
    Private Sub ZalmeniaBrowser_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' The progress dialog runs on its own thread so that its modal ShowDialog loop does
            ' not block this form while the page loads.
            progressThread = New System.Threading.Thread(AddressOf ShowProgressBar)
            progressThread.Start()

        Catch ex As Exception
            MsgBox("Threading Error :" & ex.StackTrace & ex.Message)
        End Try

    End Sub
    Private Sub ShowProgressBar()
        progress = New theProgress
        progress.ShowDialog()
    End Sub

    Private Sub WebBrowser1_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles WebBrowser1.DocumentCompleted
        ' A completed document ends the progress thread, and the dialog with it.
        progressThread.Abort()

        ' Only a non-empty title replaces the caption, so pages without one keep the form's
        ' current text.
        If (Not (WebBrowser1.DocumentTitle Is Nothing)) AndAlso WebBrowser1.DocumentTitle <> "" Then
            Me.Text = WebBrowser1.DocumentTitle
        End If
    End Sub
    Private Sub ZalmeniaBrowser_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' The thread is also ended on close, so the dialog does not outlive the form when the page
        ' never finished loading.
        progressThread.Abort()
    End Sub
    Private Sub WebBrowser1_NewWindow(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles WebBrowser1.NewWindow

    End Sub

End Class
