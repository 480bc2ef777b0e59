Imports Outlook = Microsoft.Office.Interop.Outlook

Partial Public Class ThisAddIn
#Region "Startup1"
    Public WithEvents myApplicationWrapper As ApplicationColWrapper

    Private Sub ThisAddIn_Startup(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Startup
        Addtrace("Add in started")
        Application = Me.Application
        myApplicationWrapper = New ApplicationColWrapper()
        myApplicationWrapper.Application = Application

        AddHandler Application.Inspectors.NewInspector, New Outlook.InspectorsEvents_NewInspectorEventHandler(AddressOf Inspectors_NewInspector)
        flagFirst = True

    End Sub

    Private Sub ThisAddIn_Shutdown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shutdown
        Addtrace("Add in Ended")

    End Sub

#End Region

    Public Sub myInspectorWrapper(ByVal Inspector As Outlook.Inspector) Handles myApplicationWrapper.NewInspector
        Addtrace("Inspector added")
    End Sub

    Dim input As InputBox
    Private Sub Inspectors_NewInspector(ByVal Inspector As Outlook.Inspector)
        Addtrace("Inspector started for new message/email")
        Dim myinsp As New InspectorWrapper
        myinsp.WrapInspector(Inspector)
        myInspectors.Add(myinsp)
    End Sub

    Private myInspectors As New Collections.ArrayList()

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
