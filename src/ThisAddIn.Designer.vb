Imports Outlook = Microsoft.Office.Interop.Outlook

Partial Public Class ThisAddIn
#Region "VSTO generated code"

    'Note: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    Private Sub InternalStartup()
        AddHandler Me.Startup, New System.EventHandler(AddressOf ThisAddIn_Startup)
        AddHandler Me.Shutdown, New System.EventHandler(AddressOf ThisAddIn_Shutdown)
    End Sub

#End Region

End Class
