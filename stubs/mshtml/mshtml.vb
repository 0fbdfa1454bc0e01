' Stand-in for Microsoft's Microsoft.mshtml interop assembly, which no registry here serves: the
' mshtml interfaces and members that src/WebBrowser.vb calls, and nothing more. Nothing here
' implements them; on Windows the browser's own document objects do.
Public Interface HTMLBody
    Function createControlRange() As Object
End Interface

Public Interface IHTMLControlElement
End Interface

Public Interface IHTMLControlRange
    Sub add(ByVal item As IHTMLControlElement)
    Function execCommand(ByVal cmdID As String, ByVal showUI As Boolean) As Boolean
End Interface

Public Interface HTMLDocument
    ReadOnly Property frames As FramesCollection
End Interface

Public Interface IHTMLFramesCollection2
    ReadOnly Property length As Integer
End Interface

Public Interface FramesCollection
    Inherits IHTMLFramesCollection2
    Function item(ByRef pvarIndex As Object) As Object
End Interface

Public Interface IHTMLWindow2
    ReadOnly Property document As HTMLDocument
End Interface
