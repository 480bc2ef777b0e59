Imports Microsoft.Office.Core

Partial Public Class InspectorWrapper

    ''' <summary>
    ''' Adds the temporary "Zalmenia Inc." bar to the mail window: a pop-up with Options, About and
    ''' the profiles, then the action buttons of the chosen profile.
    ''' </summary>
    Private Sub CreateToolbarForReadMail(ByVal insp As Microsoft.Office.Interop.Outlook.Inspector)
        If Not ReadXml() Then Exit Sub
        tempComandBar = AddZalmeniaBar(insp.CommandBars, strZalmeNia, OptionDropDown, customizeBtn1, Shwabtbtn)
        AddHandler customizeBtn1.Click, AddressOf OptionButton_Click
        AddHandler Shwabtbtn.Click, AddressOf showabout
        profileButtons1 = AddProfileEntries(OptionDropDown, AddressOf ProfileButton_Click)
        myActionsButtons1 = AddActionButtons(tempComandBar, ZalmeniaButtonNavigator, AddressOf ActionButtonClickIns)
        tempComandBar.Visible = True
    End Sub

    Private Sub ProfileButton_Click(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)
        CreateProfileBar(Ctrl.Caption)
    End Sub

    ''' <summary>
    ''' Replaces the action buttons with those of the list.
    ''' </summary>
    Private Sub GenerateProfileButtons1(ByVal buttons As System.Xml.XmlNodeList)
        For Each btn As CommandBarButton In myActionsButtons1
            btn.Delete()
        Next
        myActionsButtons1 = AddActionButtons(tempComandBar, buttons, AddressOf ActionButtonClickIns)
    End Sub

    ''' <summary>
    ''' Removes what CreateToolbarForReadMail made, so that it can build the bar again.
    ''' </summary>
    Private Function JustRemoveToolbar1() As Boolean
        tempComandBar.Delete()
        Return True
    End Function

    Private Sub RemoveToolbar1()
        JustRemoveToolbar1()
    End Sub
End Class
