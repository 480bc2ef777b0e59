''' <summary>
''' Holds one shared ThisAddIn reference that any code in the assembly can read, and that can be set
''' only once.
''' </summary>
<System.Diagnostics.DebuggerNonUserCode()> _
Friend NotInheritable Class Globals

    Private Shared _ThisAddIn As ThisAddIn

    Friend Shared Property ThisAddIn() As ThisAddIn
        Get
            Return _ThisAddIn
        End Get
        Set(ByVal value As ThisAddIn)
            ' Assigning Nothing leaves the property settable, but once a value is stored, any
            ' later assignment throws.
            If _ThisAddIn Is Nothing Then
                _ThisAddIn = value
            Else
                Throw New NotSupportedException
            End If
        End Set
    End Property

End Class
