' Stand-in for Internet Explorer's HTML document interfaces (mshtml), which no
' package serves and this machine lacks: only the members the control calls,
' typed as it uses them. Nothing here implements them; the browser does.
Namespace mshtml

    Public Interface HTMLDocument
        ReadOnly Property body As IHTMLElement
        ReadOnly Property documentElement As IHTMLElement
        ReadOnly Property selection As IHTMLSelectionObject
        ReadOnly Property parentWindow As IHTMLWindow2
        Function getElementById(ByVal v As String) As IHTMLElement
    End Interface

    Public Interface IHTMLWindow2
        ReadOnly Property document As HTMLDocument
        Function execScript(ByVal code As String, ByVal language As String) As Object
    End Interface

    Public Interface IHTMLSelectionObject
        ReadOnly Property type As String
        Sub clear()
        Function createRange() As Object
    End Interface

    Public Interface IHTMLTxtRange
        Property text As String
        ReadOnly Property htmlText As String
        Function findText(ByVal [String] As String, ByVal count As Integer, ByVal Flags As Integer) As Boolean
        Sub [select]()
        Function parentElement() As IHTMLElement
        Function getBookmark() As String
    End Interface

    Public Interface IHTMLControlRange
        Function item(ByVal index As Integer) As IHTMLElement
    End Interface

    Public Interface IHTMLElement
        ReadOnly Property tagName As String
        ReadOnly Property parentElement As IHTMLElement
        Property innerHTML As String
        Property outerHTML As String
        Function removeAttribute(ByVal strAttributeName As String, ByVal lFlags As Integer) As Boolean
    End Interface

    Public Interface IHTMLDOMNode
        Function removeNode(ByVal fDeep As Boolean) As IHTMLDOMNode
    End Interface

    Public Interface IHTMLBodyElement
        Function createTextRange() As IHTMLTxtRange
    End Interface

    Public Interface HTMLAnchorElement
        Inherits IHTMLElement, IHTMLDOMNode
    End Interface

    Public Interface HTMLImg
        Inherits IHTMLElement, IHTMLDOMNode
    End Interface

    Public Interface HTMLIFrame
        Inherits IHTMLElement
        ReadOnly Property contentWindow As IHTMLWindow2
    End Interface

    Public Interface IHTMLEventObj
        ReadOnly Property altKey As Boolean
        ReadOnly Property keyCode As Integer
        Property cancelBubble As Boolean
        Property returnValue As Object
    End Interface

    ' Visual Basic declares no event whose delegate returns a value, so here the handler is a Sub;
    ' the control's handler cancels the key through the event object all the same.
    Public Delegate Sub HTMLDocumentEvents2_onkeypressEventHandler(ByVal pEvtObj As IHTMLEventObj)

    Public Interface HTMLDocumentEvents2_Event
        Event onkeypress As HTMLDocumentEvents2_onkeypressEventHandler
    End Interface

End Namespace
