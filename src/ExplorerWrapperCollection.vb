''' <summary>
''' Keyed store of ExplorerColWrapper objects built on DictionaryBase: Add, the default item, keys
''' and Remove all pass straight through to the inner dictionary.
''' </summary>
Public Class ExplorerWrapperCollection : Inherits System.Collections.DictionaryBase
  Public expCount As Integer
  Public flagFirst As Integer
  Public expId As Integer

  Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer

  Public Sub Add(ByVal myWrap As ExplorerColWrapper, ByVal myKey As String)
    ' A key that is already present makes Dictionary.Add throw rather than replace the entry; use
    ' item to overwrite.
    Dictionary.Add(myKey, myWrap)
  End Sub

  Public Default Property item(ByVal theKey As String) As ExplorerColWrapper
    Get
      ' An absent key yields Nothing, and TryCast also gives Nothing for any stored value that is
      ' not an ExplorerColWrapper.
      Return TryCast(Dictionary(theKey), ExplorerColWrapper)
    End Get
    Set(ByVal Value As ExplorerColWrapper)
      Dictionary(theKey) = Value
    End Set
  End Property

  Public ReadOnly Property keys() As System.Collections.ICollection
    Get
      Return Dictionary.Keys
    End Get
  End Property

  Public Sub Remove(ByVal theKey As String)
    Dictionary.Remove(theKey)
  End Sub
End Class
