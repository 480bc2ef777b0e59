' Tracks Outlook explorers in a shared collection keyed by a running integer turned into a string,
' and hands each new inspector showing a mail item to allInspHelper. AddExp returns the key, and
' KillExpl needs both that key and the same wrapper to remove the entry.
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Office = Microsoft.Office.Core
Imports System.Windows.Forms

Public Class ExplorerHelperClass
    Shared ExplorerList As New ExplorerWrapperCollection
    Private intID As Integer
    Public allInspHelper As New InspectorHelperClass
    Private WithEvents myInspectors As Outlook.Inspectors
    Public Sub New()
        myInspectors = Globals.ThisAddIn.Application.Inspectors
    End Sub
    Public Function AddExp(ByVal Explorer As Outlook.Explorer) As String
        Dim ExplWrap As ExplorerColWrapper = New ExplorerColWrapper
        Dim strKey As String

        ' Errors are ignored, so a failing Add still returns the key and still advances the
        ' counter.
        On Error Resume Next
        ExplWrap.Explorer = Explorer
        ExplWrap.Key = intID
        strKey = intID
        ExplorerList.Add(ExplWrap, strKey)
        ExplorerList(strKey) = ExplWrap
        AddExp = strKey
        intID = intID + 1 'update the ID
        ExplWrap = Nothing

    End Function
    Public Sub KillExpl(ByVal intID As Integer, ByVal explorerWrap As ExplorerColWrapper)
        Try
            Dim ExplWrap As ExplorerColWrapper
            ExplWrap = ExplorerList(CStr(intID))
            If ExplWrap Is Nothing = False Then
                ' Removes only when the stored entry is this exact wrapper, so a different wrapper
                ' held under the same key stays.
                If ExplWrap Is explorerWrap Then
                    ExplorerList.Remove(CStr(intID))
                End If
            End If
            ExplWrap = Nothing
        Catch ex As Exception
            Addtrace("Error while Killing Explorer. Details: " & ex.Message)
        End Try
    End Sub

    Private Sub myInspectors_NewInspector(ByVal Inspector As Outlook.Inspector) Handles myInspectors.NewInspector
        On Error Resume Next
        Dim Item As Object

        Item = Inspector.CurrentItem
        ' Inspectors for other item types are left untracked.
        If TypeOf Item Is Outlook.MailItem Then
            allInspHelper.AddInsp(Inspector)
        End If
        Item = Nothing
    End Sub


End Class
