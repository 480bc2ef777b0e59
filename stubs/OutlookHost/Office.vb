' Stand-in for Office's command bars (Microsoft.Office.Core), part of the Office host that cannot be
' had here: the bars of an Outlook window, their buttons and pop-ups. Execute runs a button's Click,
' as Office's does when the user clicks it.
Namespace Microsoft.Office.Core

    Public Enum MsoControlType
        msoControlButton = 1
        msoControlPopup = 10
    End Enum

    Public Enum MsoButtonStyle
        msoButtonCaption = 2
    End Enum

    Public Enum MsoBarPosition
        msoBarTop = 1
    End Enum

    Public Class CommandBars
        Friend ReadOnly bars As New List(Of CommandBar)

        Public Function Add(Optional ByVal Name As Object = Nothing, Optional ByVal Position As Object = Nothing, Optional ByVal MenuBar As Object = Nothing, Optional ByVal Temporary As Object = Nothing) As CommandBar
            If Item(Name) IsNot Nothing Then Throw New ArgumentException("A command bar named " & Name & " exists already.")
            Dim bar As New CommandBar(Me, Name)
            bars.Add(bar)
            Return bar
        End Function

        ''' <summary>The bar of that name, or at that 1-based index.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As CommandBar
            Get
                ' A name that no bar has gives Nothing here, whereas Office's CommandBars raises
                ' an error for an unknown bar name.
                If TypeOf Index Is String Then Return bars.Find(Function(b) b.Name = Index)
                Return bars(CInt(Index) - 1)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return bars.Count
            End Get
        End Property
    End Class

    Public Class CommandBar
        Private ReadOnly owner As CommandBars
        Public ReadOnly Name As String
        Public Visible As Boolean
        Public ReadOnly Controls As New CommandBarControls

        Friend Sub New(ByVal owner As CommandBars, ByVal name As String)
            Me.owner = owner
            Me.Name = name
        End Sub

        Public Sub Delete()
            owner.bars.Remove(Me)
        End Sub
    End Class

    Public Class CommandBarControls
        Inherits HostList(Of CommandBarControl)

        Public Function Add(Optional ByVal Type As Object = Nothing, Optional ByVal Id As Object = Nothing, Optional ByVal Parameter As Object = Nothing, Optional ByVal Before As Object = Nothing, Optional ByVal Temporary As Object = Nothing) As CommandBarControl
            Dim control As CommandBarControl
            ' Every type but msoControlPopup yields a plain button, and Id, Parameter, Before and
            ' Temporary are ignored, while Office builds each control type it knows and honours
            ' those arguments.
            If Type = MsoControlType.msoControlPopup Then control = New CommandBarPopup Else control = New CommandBarButton
            control.owner = Me
            list.Add(control)
            Return control
        End Function
    End Class

    Public Class CommandBarControl
        Friend owner As CommandBarControls
        Public Property Caption As String = ""
        Public Property Tag As String = ""
        Public Property Enabled As Boolean = True

        Public Sub Delete()
            owner.list.Remove(Me)
        End Sub

        Public Overridable Sub Execute()
        End Sub
    End Class

    Public Delegate Sub _CommandBarButtonEvents_ClickEventHandler(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)

    Public Class CommandBarButton
        Inherits CommandBarControl

        Public Style As MsoButtonStyle

        Public Event Click As _CommandBarButtonEvents_ClickEventHandler

        Public Overrides Sub Execute()
            Dim cancelDefault As Boolean = False
            RaiseEvent Click(Me, cancelDefault)
        End Sub
    End Class

    Public Class CommandBarPopup
        Inherits CommandBarControl

        Public ReadOnly Controls As New CommandBarControls
    End Class
End Namespace
