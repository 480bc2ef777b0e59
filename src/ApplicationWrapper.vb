Imports Microsoft.Office.Interop

''' <summary>
''' Wrapper class used to wrap the Application class
''' </summary>
''' <remarks></remarks>
Public Class ApplicationWrapper
   Inherits System.ComponentModel.Component


    'Outlook.Application variable
   Private WithEvents Application As Outlook.Application

    'Outlook.Explorers variable
   Public WithEvents expCollection As Outlook.Explorers

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>
   Public Sub New()
		'The Globals.ThisAddIn.Application variable refers to the instance of
		'the Outlook Application in a VSTO add-in. The Application variable is 
		'Marked with the WithEvents keyword to get the events from the Outlook Application.
		Application = Globals.ThisAddIn.Application
    End Sub

    ''' <summary>
    ''' Method to initialize the InitializeComponent
    ''' </summary>
    ''' <remarks></remarks>
   Private Sub InitializeComponent()

   End Sub

    ''' <summary>
    ''' Method to handle the NewExplorer event of the Outlook.Explorers collection. When a user opens
    ''' a new Explorer in Outlook, the NewExplorer event fires and executes the code bellow.
    ''' </summary>
    ''' <param name="Explorer"></param>
    ''' <remarks></remarks>
   Private Sub expCollection_NewExplorer(ByVal Explorer As _
         Outlook.Explorer) Handles expCollection.NewExplorer
       ' Any error from AddExp is ignored, so this handler does not raise it.
       On Error Resume Next
       ' flagFirst counts open explorers. Startup sets 1 for the first window and each new window
       ' adds one, so a second window makes it 2.
       mdlZalmenia.flagFirst = mdlZalmenia.flagFirst + 1
       'Add the Explorer that has just opened to the collection of Explorers
       allExplorerHelper.AddExp(Explorer)

   End Sub

    ''' <summary>
    ''' Method used to add the explorer that has opened to the collection of Explorers
    ''' </summary>
    ''' <param name="explorer"></param>
    ''' <remarks></remarks>
   Private Sub AddExplorerInCollectionFirstTime(ByVal explorer As _
      Outlook.Explorer)
        On Error Resume Next
        allExplorerHelper.AddExp(explorer)


   End Sub

    ''' <summary>
    ''' Method that executes the code when the Quit event of Outlook.Application is fired
    ''' </summary>
    ''' <remarks></remarks>
   Private Sub Application_Quit() Handles Application.Quit
      ' Setting the WithEvents field to Nothing also unhooks the NewExplorer handler.
      expCollection = Nothing
      'The ExplorerHelperClass instance
      allExplorerHelper = Nothing

   End Sub

    ''' <summary>
    ''' Method that executes the code when the Startup event of Outlook.Application is fired
    ''' </summary>
    ''' <remarks></remarks>
   Private Sub Application_Startup() Handles Application.Startup
      
      'The collection that holds all the open Explorers objects. This is 
      'declared with the WithEvents keyword to get events
      expCollection = Application.Explorers
      ' NewExplorer only fires for windows opened after expCollection is set, so the window
      ' already open at startup is added here. With zero or several explorers open, none is added.
      If (expCollection.Count() = 1) Then
			mdlZalmenia.flagFirst = 1
			AddExplorerInCollectionFirstTime(Application.ActiveExplorer())
		End If
   End Sub

    ''' <summary>
    ''' Variable that holds the explorer of every outlook window
    ''' </summary>
    ''' <remarks></remarks>
   Public allExplorerHelper As New ExplorerHelperClass()
End Class
