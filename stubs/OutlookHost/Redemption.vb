' Stand-in for Redemption, the library that reads an Outlook mail's MAPI properties, which cannot be
' had here: SafeMailItem reads them from the Outlook stand-in's mail.
Imports Microsoft.Office.Interop.Outlook

Namespace Redemption

    Public Class SafeMailItem
        Public Item As Object

        ''' <summary>The MAPI property of that tag: &amp;H7D001E the internet headers,
        ''' &amp;H65001E the sender's e-mail address.</summary>
        Public ReadOnly Property Fields(ByVal PropTag As Integer) As Object
            Get
                Dim mail As MailItem = Item
                Select Case PropTag
                    Case &H7D001E
                        Return mail.InternetHeaders
                    Case &H65001E
                        Return mail.SenderEmailAddress
                End Select
                Return Nothing
            End Get
        End Property
    End Class
End Namespace
