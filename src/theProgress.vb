''' <summary>
''' The wait form shown while the add-in talks to the Zalmenia server.
''' </summary>
Public Class theProgress

    ''' <summary>
    ''' Shows the form until the work ends and its thread is aborted; the form then goes with its
    ''' thread.
    ''' </summary>
    Public Shadows Function ShowDialog() As DialogResult
        Try
            Return MyBase.ShowDialog()
        Finally
            Dispose()
        End Try
    End Function
End Class
