Imports Microsoft.Office.Core

Partial Public Class InspectorWrapper

    ''' <summary>
    ''' Adds the temporary "Zalmenia Inc." bar to the mail window: a pop-up with Options, About and
    ''' the profiles, then the action buttons of the chosen profile.
    ''' </summary>
    Private Sub CreateToolbarForReadMail(ByVal insp As Microsoft.Office.Interop.Outlook.Inspector)
        If Not ReadXml() Then Exit Sub
        ZalmeniaBar = AddZalmeniaBar(insp.CommandBars, strZalmenia, OptionDropDown, customizeBtn, showAboutBtn)
        AddHandler customizeBtn.Click, AddressOf OptionButton_Click
        AddHandler showAboutBtn.Click, AddressOf showabout
        profileButtons = AddProfileEntries(OptionDropDown, AddressOf ProfileButton_Click)
        myActionsButtons = AddActionButtons(ZalmeniaBar, ZalmeniaButtonNavigator, AddressOf ActionButtonClickIns)
        ZalmeniaBar.Visible = True
    End Sub

    Private Sub ProfileButton_Click(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)
        CreateProfileBar(Ctrl.Caption)
    End Sub

    ''' <summary>
    ''' Replaces the action buttons with those of the list.
    ''' </summary>
    Private Sub GenerateProfileButtons(ByVal buttons As System.Xml.XmlNodeList)
        For Each btn As CommandBarButton In myActionsButtons
            btn.Delete()
        Next
        myActionsButtons = AddActionButtons(ZalmeniaBar, buttons, AddressOf ActionButtonClickIns)
    End Sub

    ''' <summary>
    ''' Removes what CreateToolbarForReadMail made, so that it can build the bar again.
    ''' </summary>
    Private Function JustRemoveToolbar() As Boolean
        ZalmeniaBar.Delete()
        Return True
    End Function

    Private Sub RemoveToolbar()
        JustRemoveToolbar()
    End Sub
End Class
