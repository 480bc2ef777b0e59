''' <summary>
''' Stores InspectorWrapper objects in a DictionaryBase under string keys, so each wrapper is added,
''' looked up, replaced and removed by its key text.
''' </summary>
Public Class InspectorWrapperCollection
    Inherits System.Collections.DictionaryBase
    Public Sub Add(ByVal myWrap As InspectorWrapper, ByVal myKey As String)
        ' Throws if the key is already present.
        MyBase.Dictionary.Add(myKey, myWrap)
    End Sub
    Default Public Property item(ByVal theKey As String) As InspectorWrapper
        Get
            ' A missing key yields Nothing rather than an exception.
            Return TryCast(MyBase.Dictionary.Item(theKey), InspectorWrapper)
        End Get
        Set(ByVal Value As InspectorWrapper)
            ' Adds the key when absent, otherwise replaces its wrapper.
            MyBase.Dictionary.Item(theKey) = Value
        End Set
    End Property
    Public ReadOnly Property keys() As System.Collections.ICollection
        Get
            Return MyBase.Dictionary.Keys
        End Get
    End Property
    Public Sub Remove(ByVal theKey As String)
        ' A missing key is ignored.
        MyBase.Dictionary.Remove(theKey)
    End Sub

End Class
