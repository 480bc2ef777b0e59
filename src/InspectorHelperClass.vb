Imports Microsoft.Office.Interop.Outlook

Public Class InspectorHelperClass
    'This private variable stores unique, arbitrary ID values for 
    '   retrieving InspectorWrapper objects from the collection. 
    Private intID As Integer = 1

    'Stores a wrapper for each open Inspector/window.
    Public Shared InspectorsList As New InspectorWrapperCollection

    'Registers an Inspector in the InspectorsList collection
    Public Function AddInsp(ByVal Inspector As Inspector) As String
        ' Any error below is skipped and execution continues at the next statement.
        On Error Resume Next
        'Look for a wrapper already stored under the current ID.
        Dim wrapResult As InspectorWrapper = InspectorsList.item(intID)
        ' If the current ID is already taken, nothing is registered and Nothing is returned.
        If Not wrapResult Is Nothing Then
        Else
            'Create a wrapper for the current Inspector object.
            Dim myWrap As New InspectorWrapper
            On Error Resume Next
            'Get a reference to the item currently being inspected.
            Dim itmTemp As Object = Inspector.CurrentItem
            'Store the current item in the MailItem as appropriate.
            If TypeOf itmTemp Is MailItem Then
                ' Other item types leave MailItem unset.
                myWrap.MailItem = itmTemp
            End If
            itmTemp = Nothing
            'Add the Inspector object to the Inspector property.
            myWrap.Inspector = Inspector

            'Remove the leftover CommandBar.
            If intID = 0 Then
                On Error Resume Next
                Inspector.CommandBars("Zalmenia Inc.").Delete()
            End If


            'Store the unique ID for this scenario in a variable for later addition
            '   to the collection. This ID will not change.
            Dim strIntID As String = intID

            'Add entry to the collection
            myWrap.Key = intID
            ' The ID becomes the string key, so 1 is stored as "1"; the caller needs it for
            ' KillInsp.
            InspectorsList.Add(myWrap, strIntID)
            InspectorsList.Item(strIntID) = myWrap
            intID = intID + 1

            Return strIntID
        End If

        Return Nothing
    End Function
    'Unregisters a closing Inspector from InspectorsList
    Public Sub KillInsp(ByVal intID As Integer, ByVal inspWrap As InspectorWrapper)
        On Error Resume Next
        Dim wrapResult As InspectorWrapper = InspectorsList.item(intID)
        If Not wrapResult Is Nothing Then
            ' Removes the entry only if it holds this same wrapper instance, so another wrapper
            ' cannot unregister it.
            If wrapResult Is inspWrap Then
                InspectorsList.Remove(intID)
            End If
        End If
    End Sub
End Class
