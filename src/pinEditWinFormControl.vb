Imports System.Runtime.InteropServices
Imports System.Resources
Imports System.Threading
Imports System.IO
Imports System.Xml
Imports System.Security.Cryptography
Imports System.Reflection
Imports Microsoft.Win32
Imports System.ComponentModel
Imports mshtml

Partial Public Class pinEditWinFormControl
    Inherits System.Windows.Forms.UserControl

    Dim m_cSelection As New SelectionClass
    ''' <summary>
    ''' Compared by checkLicense with the number formed by the first two characters of the decoded
    ''' key; a key whose number is lower fails the check.
    ''' </summary>
    Dim m_iEditVersionIntern As Integer = 70  '7.0
    ''' <summary>
    ''' The same kind of threshold, used by checkSpellLicense.
    ''' </summary>
    Dim m_iSpellVersionIntern As Integer = 70  '7.0
    ''' <summary>
    ''' Shown in lblMessage when the control is resized in the designer, where both browsers are
    ''' moved out of view.
    ''' </summary>
    Dim m_sDisplayVersion As String = "pinEdit .Net 7.5"
    ''' <summary>
    ''' Initial value of m_sToolbar, so with the default Internal toolbar mode it reaches the editor
    ''' page as the tb query parameter; setting ModeToolbar to XML empties m_sToolbar and nothing in
    ''' this class restores it.
    ''' </summary>
    Dim m_sToolbarConfiguration_HTML As String = "T97020365SE04SE057680SE64SE0607086177SE0910TEDITS4911601213141516176257;T9619562021222324512526SE2728293098SE31323334SE3536;T828384SE858687SE9091SE92SE93SE9495TEDIDITS48783752587218;B535455;L7559383940414243444563464748"
    ''' <summary>
    ''' Captured when the page reports LOSTFOCUS; Browser_Navigating selects it again before a
    ''' dropped image file is inserted, so the image goes where the selection was when focus left
    ''' the editor.
    ''' </summary>
    Dim objSaveRange As mshtml.IHTMLTxtRange
    ''' <summary>
    ''' Bookmark of the selection, taken at the same LOSTFOCUS moment as objSaveRange.
    ''' </summary>
    Dim m_sBookmark As String

    ' Default Values
    Private Const DEFAULT_LANGUAGE As String = "EN"
    Private Const DEFAULT_STYLE As String = "Office2003"
    Private Const DEFAULT_BR As Boolean = True

    ' Private Properties
    Dim m_sText As String = ""
    Dim m_enStyle As enStyle = enStyle.Style5
    Dim m_sLanguage As String = DEFAULT_LANGUAGE
    ''' <summary>
    ''' Set True only in EditorLoaded, after the page calls ClientInterface with LOADED, and not
    ''' reset anywhere in this class; most members that talk to the page check it and do nothing, or
    ''' return "", 0, False or Nothing, while it is False. Until then m_sText holds content given
    ''' through Text, which EditorLoaded writes into the editor.
    ''' </summary>
    Dim m_isLoaded As Boolean = False
    Dim m_sLastEvent As String = ""
    Dim m_sLastEventDate As Date = Now
    ''' <summary>
    ''' Selects which editGet… script function EditGetText calls, and so what the Text getter
    ''' returns.
    ''' </summary>
    Dim m_textmode As enTextMode = enTextMode.HTML
    Dim m_sToolbar As String = m_sToolbarConfiguration_HTML
    Dim m_bIsBR As Boolean = True
    ''' <summary>
    ''' Editor root folder, ending in a backslash whenever it is not empty (see EditorDirectory);
    ''' empty means InitEditor and Reload look in the folder of the entry assembly.
    ''' </summary>
    Dim m_sInstallPath As String = ""
    Dim m_bLoadDone As Boolean = False
    ''' <summary>
    ''' Set once Browser has been sent to the editor page; InitEditor skips all work while it is
    ''' True, which keeps the repeated InitEditor calls from the Paint handlers from reloading the
    ''' page.
    ''' </summary>
    Dim m_bEditorFound As Boolean = False
    ''' <summary>
    ''' Limits the missing-editor message box to one showing until Initialize clears it again.
    ''' </summary>
    Dim m_bEditorMissingShown As Boolean = False
    Dim m_enHtmlMode As enHtmlMode = enHtmlMode.All
    Dim m_enReturnMode As enReturnMode = enReturnMode.WP
    Dim m_sFile As String = ""
    Dim m_bMenu As Boolean = True
    Dim m_enToolbarConfig As enToolbarConfiguration = enToolbarConfiguration.Internal
    ''' <summary>
    ''' Mode requested through the Mode property; BuildParameters turns HTML or Preview into sm=s,
    ''' and EditorLoaded switches to it once the page has loaded.
    ''' </summary>
    Dim m_enStartMode As enMode = enMode.Edit
    Dim m_bAutofocus As Boolean = False
    Dim m_bHierarchyBar As Boolean = True
    Dim m_sUserCode As String = ""
    Dim m_sErrorMessage As String = ""
    Dim m_bDocumentView As Boolean = True
    Dim m_bAttributeArea As Boolean = False
    Dim m_bReadOnly As Boolean = False
    Dim m_bSyntaxColoring As Boolean = True
    Dim m_bFirstTableRowIsHeader As Boolean = True
    Dim m_sLicenseKey As String = ""
    Dim m_bChanged As Boolean = False
    Dim m_sBaseReferenceLink As String = ""
    Dim m_sBaseReferenceImage As String = ""
    ''' <summary>
    ''' Counts Timer ticks; Timer_Tick resets it to 0 when it reaches 15.
    ''' </summary>
    Dim m_iTimerCount As Integer = 0
    ''' <summary>
    ''' Cleared by InitEditor when checkLicense passes; while it stays True the INIT handshake in
    ''' ClientInterface skips the __editSev call.
    ''' </summary>
    Dim m_bIsEvaluation As Boolean = True
    Dim m_sDefaultFont As String = ""
    Dim m_sDefaultFontSize As String = ""
    Dim m_sAbsoluteAutoTextUrl As String = ""
    Dim m_sAbsoluteAutoTextPath As String = ""
    Dim m_bRuler As Boolean = True
    Dim m_bSidebar As Boolean = True
    Dim m_bStatusbar As Boolean = True
    Dim m_enRulerUnit As enRulerUnit = enRulerUnit.Pixel
    Dim m_sInlineStyle As String = ""
    Dim m_sToolbarScriptId As String = ""
    Dim m_bEditorOnly As Boolean = False
    Dim m_bHttpsSupport As Boolean = False
    Dim m_bSupportPostback As Boolean = False
    Dim m_sCallback As String = ""
    Dim m_enUserMode As enUserMode = enUserMode.WordProcessor
    Dim m_sDocumentBackgroundColor As String = ""
    ''' <summary>
    ''' Toolbar XML stored with CR and LF removed and backslashes and double quotes escaped, so
    ''' ClientInterface can put it straight into a double-quoted script literal on INIT; any
    ''' non-empty value also adds tbx=1 to the query string.
    ''' </summary>
    Dim m_sToolbarXML As String = ""
    Dim m_bToolbarXML As Boolean = False
    Dim m_bOptimizer As Boolean = False
    Dim m_sOptimizerPath As String = ""
    Dim m_bUseFontTagFormatting As Boolean = False
    Dim m_bUseOnlyStyleFormatting As Boolean = True
    Dim m_bConvertChar As Boolean = False
    Dim m_enXHTMLType As enXHTMLType = enXHTMLType.XHTML_10_TRANS

    ''' <summary>
    ''' Sent as dow in the query string whenever it is not empty.
    ''' </summary>
    Dim m_sDocumentWidth As String = "794"
    Dim m_sToolbarXMLPath As String = ""

    Dim m_enFormatMode As enFormatMode = enFormatMode.Advanced

    Dim m_enFontSizeType As enFontSizeType = enFontSizeType.pt
    Dim m_bDebugMode As Boolean = False

    ' Events
    Event CreateTable(ByVal sender As Object, ByVal rows As Integer, ByVal columns As Integer, ByRef Cancel As Boolean)
    ''' <summary>
    ''' Like CreateTable, this event carries a ByRef Cancel flag; when a handler sets it,
    ''' ClientInterface answers the page's call with "1" instead of "".
    ''' </summary>
    Event RequireOptimization(ByVal sender As Object, ByRef Cancel As Boolean)
    Event CustomAction(ByVal sender As Object, ByVal Key As String)
    Event ToolbarAction(ByVal sender As Object, ByVal Key As String)
    Event ToolbarReady(ByVal sender As Object)
    Event Ready(ByVal sender As Object)
    Event Changed(ByVal sender As Object)
    Event Paste(ByVal sender As Object)
    ''' <summary>
    ''' Raised only when ModeToolbar is External; ClientInterface ignores TOOLBARUPDATE calls
    ''' otherwise.
    ''' </summary>
    Event ToolbarUpdate(ByVal sender As Object, ByVal status As ToolbarStatus)
    ''' <summary>
    ''' The five string arguments are the page's param1 to param5, passed on unchanged.
    ''' </summary>
    Event ListStyles(ByVal sender As Object, ByVal Name As String, ByVal html As String, ByVal type As String, ByVal useImage As String, ByVal tag As String)
    Event AfterImageAdd(ByVal sender As Object, ByVal image As Object)

    Dim m_sDictionaryPath As String = ""
    Dim m_sUserDictionaryPath As String = ""
    Dim m_sSpellLicenseKey As String = ""
    ''' <summary>
    ''' True once Spell has created and configured m_objSpell; SpellOff clears it so the next Spell
    ''' call builds a fresh object.
    ''' </summary>
    Dim m_isDictionarySet As Boolean = False
    ''' <summary>
    ''' Declared As Object, so its members (spell, Suggestions, addWord, IgnoreAll, DictionaryPath)
    ''' are resolved late, at run time.
    ''' </summary>
    Dim m_objSpell As Object
    ''' <summary>
    ''' Sent to the page through editSpellDelay only when Spell first sets up the dictionary; later
    ''' changes reach the page only after SpellOff and another Spell call.
    ''' </summary>
    Dim m_lSpellDelay As Long = 1500

    ''' <summary>
    ''' Declared WithEvents so ControlParentForm_Paint can call InitEditor whenever the hosting form
    ''' paints; the ParentChanged handlers keep it pointing at the current form.
    ''' </summary>
    Friend WithEvents ControlParentForm As System.Windows.Forms.Form
    ''' <summary>
    ''' Topmost ancestor found when the control sits in a container that is not yet on a form; its
    ''' ParentChanged event fills in ControlParentForm later.
    ''' </summary>
    Friend WithEvents ControlContainer As System.Windows.Forms.Control

    ''' <summary>
    ''' Browser is disabled when the constructor sees design mode; the Resize handler also moves it
    ''' out of view in that case.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        If Me.DesignMode Then
            Browser.Enabled = False
        End If
    End Sub

#Region "Properties"
    ''' <summary>
    ''' Besides adding dbm=1 to the query string, this flag turns on log file writes and the message
    ''' boxes about a missing editor file or a missing parent form.
    ''' </summary>
    <Category("Appearance"), [Bindable](False), Description("Turns html optimizer on/off"), DefaultValue(False)> _
    Public Property DebugMode() As Boolean
        Get
            Return m_bDebugMode
        End Get
        Set(ByVal Value As Boolean)
            m_bDebugMode = Value
        End Set
    End Property
    <Category("Appearance"), [Bindable](False), Description("Sets font size type to px or pt"), DefaultValue(enFontSizeType.pt)> _
Public Property FontSizeType() As enFontSizeType
        Get
            Return m_enFontSizeType
        End Get
        Set(ByVal Value As enFontSizeType)
            m_enFontSizeType = Value
        End Set
    End Property
    <Category("Appearance"), [Bindable](False), Description("Sets formatting mode to classic or advanced"), DefaultValue(enFormatMode.Advanced)> _
Public Property FormatMode() As enFormatMode
        Get
            Return m_enFormatMode
        End Get
        Set(ByVal Value As enFormatMode)
            ' Switching mode rewrites both formatting flags, which the LOADED handshake sends to
            ' the page as script globals, then calls Reload so a loaded page picks them up; before
            ' load the flags simply wait for the first LOADED.
            m_enFormatMode = Value
            If Value = enFormatMode.Advanced Then
                UseFontTagFormatting = False
                UseOnlyStyleFormatting = True
            End If
            If Value = enFormatMode.Classic Then
                UseFontTagFormatting = True
                UseOnlyStyleFormatting = False
            End If
            Reload()
        End Set
    End Property

    <Category("Appearance"), [Bindable](False), Description("Turns html optimizer on/off"), DefaultValue(False)> _
    Public Property Optimizer() As Boolean
        Get
            Return m_bOptimizer
        End Get
        Set(ByVal Value As Boolean)
            m_bOptimizer = Value
        End Set
    End Property
    ''' <summary>
    ''' Shadows Control.Focus and only asks the page to focus its editing area through editSetFocus;
    ''' before load Execute does nothing.
    ''' </summary>
    Public Function Focus() As Boolean
        Me.Execute("editSetFocus()")
    End Function
    ''' <summary>
    ''' The hidden __editData element of the outer page is the return channel: the script writes
    ''' editGetCharCount() into its value, and the attribute string is read back and converted to
    ''' Long. Any exception, including a value that cannot be converted, gives 0.
    ''' </summary>
    Public Function EditGetCharacterCount() As Long
        Try
            ExecuteScript("try { document.getElementById('__editData').value = editGetCharCount();} catch(Error) {}")
            Return Browser.Document.GetElementById("__editData").GetAttribute("value")
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Same return channel as EditGetCharacterCount; any failure gives "".
    ''' </summary>
    Public Function EditGetWord() As String
        Try
            ExecuteScript("try { document.getElementById('__editData').value = editGetWord();} catch(Error) {}")
            Return Browser.Document.GetElementById("__editData").GetAttribute("value")
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' The HTML is handed over through __editData rather than as a script literal, so it needs no
    ''' escaping. editInsertHtmlAt then overwrites that value with its result, and True is returned
    ''' only when the value read back is "true". Before load, or after an exception, the result is
    ''' False.
    ''' </summary>
    Public Function EditInsertAt(ByVal html As String, ByVal index As Integer) As Boolean
        Try
            If m_isLoaded Then
                Browser.Document.GetElementById("__editData").SetAttribute("value", html)
                ExecuteScript("try {document.getElementById('__editData').value = editInsertHtmlAt(document.getElementById('__editData').value,'" & index & "');} catch(Error) {}")
                Return Browser.Document.GetElementById("__editData").GetAttribute("value") = "true"
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Sub EditToolbarDropDownSetValue(ByVal dropdowntag As String, ByVal value As String)
        Try
            If m_isLoaded Then
                ' dropdowntag and value go through ScriptString because they are embedded in
                ' single-quoted script literals; an unknown tag only raises an error inside the
                ' script's own try block.
                Me.ExecuteScript("try {editGetToolbar('TOP').getElementByTag('" & ScriptString(dropdowntag) & "').setSelectedText('" & ScriptString(value) & "');}catch(Error){}")
            End If
        Catch ex As Exception
        End Try
    End Sub
    Public Sub EditToolbarSetObjectEnabled(ByVal tag As String, ByVal value As Boolean)
        Try
            If m_isLoaded Then
                ' Works like EditToolbarDropDownSetValue but passes the Boolean as a bare true or
                ' false literal; the visibility and status setters below use the same pattern.
                ExecuteScript("try {editGetToolbar('TOP').getElementByTag('" & ScriptString(tag) & "').setEnabled(" + IIf(value, "true", "false") + ");}catch(Error){}")
            End If
        Catch ex As Exception
        End Try
    End Sub
    Public Sub EditToolbarSetObjectVisible(ByVal tag As String, ByVal value As Boolean)
        Try
            If m_isLoaded Then
                ExecuteScript("try {editGetToolbar('TOP').getElementByTag('" & ScriptString(tag) & "').setVisible(" + IIf(value, "true", "false") + ");}catch(Error){}")
            End If
        Catch ex As Exception
        End Try
    End Sub
    Public Sub EditToolbarSetObjectStatus(ByVal tag As String, ByVal status As Boolean)
        Try
            If m_isLoaded Then
                ExecuteScript("try {editGetToolbar('TOP').getElementByTag('" & ScriptString(tag) & "').setStatus(" + IIf(status, "true", "false") + ");}catch(Error){}")
            End If
        Catch ex As Exception
        End Try
    End Sub
    Public Sub EditToolbarSetObjectTitle(ByVal tag As String, ByVal title As String)
        Try
            If m_isLoaded Then
                Me.ExecuteScript("try {editGetToolbar('TOP').getElementByTag('" & ScriptString(tag) & "').setTitle('" & ScriptString(title) & "');}catch(Error){}")
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns -1 only when an exception is thrown; before load the function ends without a Return
    ''' and yields 0.
    ''' </summary>
    Public Function EditGetCursorPosition() As Integer
        Try
            If m_isLoaded Then
                ExecuteScript("try {document.getElementById('__editData').value = editGetCursorPosition();} catch(Error) {}")
                Return Browser.Document.GetElementById("__editData").GetAttribute("value")
            End If
        Catch ex As Exception
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Returns 0 on the normal path and -1 only if building or running the script throws; pos is
    ''' inserted as a plain number.
    ''' </summary>
    Public Function EditSetCursorPosition(ByVal pos As Integer) As Integer
        Try
            If m_isLoaded Then
                ExecuteScript("try {editSetCursorPosition(" & pos & ");} catch(Error) {}")
            End If
        Catch ex As Exception
            Return -1
        End Try
    End Function
#Region "Properties SpellChecker"
    ''' <summary>
    ''' Gets or sets the dictionary path. Do not append a backslash
    ''' at the end of the path.
    ''' </summary>
    <Category("Appearance"), DefaultValue(""), Description("Defines dictionary path."), Bindable(False)> _
    Public Property DictionaryPath() As String
        Get
            Return m_sDictionaryPath
        End Get
        Set(ByVal Value As String)
            m_sDictionaryPath = Value
        End Set
    End Property
    <Category("Appearance"), DefaultValue(""), Description("Defines user dictionary path."), Bindable(False)> _
    Public Property UserDictionaryPath() As String
        Get
            Return m_sUserDictionaryPath
        End Get
        Set(ByVal Value As String)
            m_sUserDictionaryPath = Value
        End Set
    End Property
    <Category("Appearance"), DefaultValue(""), Description("Defines dictionry path."), Bindable(False)> _
    Public Property SpellLicenceKey() As String
        Get
            Return m_sSpellLicenseKey
        End Get
        Set(ByVal Value As String)
            m_sSpellLicenseKey = Value
        End Set
    End Property
    <Category("Appearance"), DefaultValue(""), Description("Defines delay after a key action when spell checker starts."), Bindable(False)> _
Public Property SpellDelay() As Long
        Get
            Return m_lSpellDelay
        End Get
        Set(ByVal Value As Long)
            m_lSpellDelay = Value
        End Set
    End Property
#End Region
    <Category("Appearance"), [Bindable](False), Description("Defines toolbar by XML file"), DefaultValue("")> _
    Public Property ToolbarXMLPath() As String
        Get
            Return m_sToolbarXMLPath
        End Get
        Set(ByVal Value As String)
            ' The new path is stored before the file is read, so on a read error the path changes
            ' while m_sToolbarXML keeps its old content and the exception text goes to
            ' ErrorMessage.
            Try
                m_sToolbarXMLPath = Value
                Dim objReader As StreamReader
                objReader = New StreamReader(Value)
                m_sToolbarXML = objReader.ReadToEnd()
                objReader.Close()
                ' Same escaping as ToolbarXMLString. Backslashes are doubled before quotes are
                ' escaped; the other order would double the backslash just placed in front of each
                ' quote. Example: a"b\c becomes a\"b\\c.
                m_sToolbarXML = m_sToolbarXML.Replace(Chr(13), "")
                m_sToolbarXML = m_sToolbarXML.Replace(Chr(10), "")
                m_sToolbarXML = m_sToolbarXML.Replace("\", "\\")
                m_sToolbarXML = m_sToolbarXML.Replace(Chr(34), "\" & Chr(34))
                ' Reload re-reads the page only when loaded; before that the XML is sent during
                ' the INIT handshake of the first load.
                If m_isLoaded Then
                    Reload()
                End If
            Catch ex As Exception
                m_sErrorMessage = ex.Message
            End Try
        End Set
    End Property
    <Category("Appearance"), [Bindable](False), Description("Defines toolbar by XML string"), DefaultValue("")> _
    Public Property ToolbarXMLString() As String
        Get
            ' Undoes the escaping in reverse order; the removed line breaks are not restored, so
            ' the value read back is the XML on a single line.
            Return m_sToolbarXML.Replace("\" & Chr(34), Chr(34)).Replace("\\", "\")
        End Get
        Set(ByVal Value As String)
            ' Unlike ToolbarXMLPath, this setter does not reload the page, so a loaded editor
            ' keeps its toolbar until something else calls Reload.
            m_sToolbarXML = Value
            m_sToolbarXML = m_sToolbarXML.Replace(Chr(13), "")
            m_sToolbarXML = m_sToolbarXML.Replace(Chr(10), "")
            m_sToolbarXML = m_sToolbarXML.Replace("\", "\\")
            m_sToolbarXML = m_sToolbarXML.Replace(Chr(34), "\" & Chr(34))
        End Set
    End Property

    <Category("Appearance"), [Bindable](False), Description("Uses font tags for formatting"), DefaultValue(False)> _
    Public Property UseFontTagFormatting() As Boolean
        Get
            Return m_bUseFontTagFormatting
        End Get
        Set(ByVal Value As Boolean)
            m_bUseFontTagFormatting = Value
        End Set
    End Property
    <Category("Appearance"), [Bindable](False), Description("Uses style attribute for formatting"), DefaultValue(True)> _
    Public Property UseOnlyStyleFormatting() As Boolean
        Get
            Return m_bUseOnlyStyleFormatting
        End Get
        Set(ByVal Value As Boolean)
            m_bUseOnlyStyleFormatting = Value
        End Set
    End Property
    <Category("Appearance"), [Bindable](False), Description("Converts special characters to html character code before reading content from editor."), DefaultValue(False)> _
    Public Property ConvertChar() As Boolean
        Get
            Return m_bConvertChar
        End Get
        Set(ByVal Value As Boolean)
            m_bConvertChar = Value
        End Set
    End Property
    <Category("Appearance"), DefaultValue(""), Description("Defines the background color of current document."), [Bindable](False)> _
    Public Property DocumentBackgroundColor() As String
        Get
            Return m_sDocumentBackgroundColor
        End Get
        Set(ByVal Value As String)
            ' Applied to the document body's background only in the LOADED handshake.
            m_sDocumentBackgroundColor = Value
        End Set
    End Property
    <Category("Appearance"), DefaultValue(""), Description("Defines the XHTML type."), [Bindable](False)> _
    Public Property XHTMLType() As enXHTMLType
        Get
            Return m_enXHTMLType
        End Get
        Set(ByVal Value As enXHTMLType)
            ' Pushed to the page only on LOADED, and only when it is not XHTML_10_STRICT.
            m_enXHTMLType = Value
        End Set
    End Property
    <Category("Appearance"), DefaultValue(""), Description("Defines width of document in pixel when documentview=true"), Bindable(False)> _
    Public Property DocumentWidth() As String
        Get
            Return m_sDocumentWidth
        End Get
        Set(ByVal Value As String)
            m_sDocumentWidth = Value
        End Set
    End Property
    <Category("Appearance"), [Bindable](False), Description("Defines the user mode (html or word processor)."), DefaultValue(enUserMode.WordProcessor)> _
Public Property UserMode() As enUserMode
        Get
            Return m_enUserMode
        End Get
        Set(ByVal Value As enUserMode)
            ' BuildParameters maps HTMLEditor to um=0 and anything else to um=1, so the page must
            ' be reloaded for a change to count.
            m_enUserMode = Value
            Reload()
        End Set
    End Property

    <Category("Design"), [Bindable](False), Description("Turns status bar on/off."), DefaultValue(True)> _
    Public Property StatusBar() As Boolean
        Get
            Return m_bStatusbar
        End Get
        Set(ByVal Value As Boolean)
            ' This and the other layout switches below (SideBar, Ruler, AttributeArea,
            ' HierarchyBar, Menu) are query parameters, so each change reloads a loaded page; in
            ' read-only mode BuildParameters forces all of them off.
            m_bStatusbar = Value
            Reload()
        End Set
    End Property
    <Category("Design"), [Bindable](False), Description("Turns side bar on/off."), DefaultValue(True)> _
    Public Property SideBar() As Boolean
        Get
            Return m_bSidebar
        End Get
        Set(ByVal Value As Boolean)
            m_bSidebar = Value
            Reload()
        End Set
    End Property

    <Category("Behavior"), [Bindable](False), Description("Defines the styles that are used within document."), DefaultValue("")> _
    Public Property InlineStyle() As String
        Get
            Return m_sInlineStyle
        End Get
        Set(ByVal Value As String)
            m_sInlineStyle = Value
        End Set
    End Property
    <Category("Design"), DefaultValue(True), [Bindable](False), Description("Turns ruler on/off when document view is on.")> _
    Public Property Ruler() As Boolean
        Get
            Return m_bRuler
        End Get
        Set(ByVal Value As Boolean)
            m_bRuler = Value
            Reload()
        End Set
    End Property
    <Category("Appearance"), [Bindable](False), Description("Defines measure of ruler."), DefaultValue(enRulerUnit.Pixel)> _
    Public Property RulerUnit() As enRulerUnit
        Get
            Return m_enRulerUnit
        End Get
        Set(ByVal Value As enRulerUnit)
            ' Sent as ruu on the next load; this setter does not reload.
            m_enRulerUnit = Value
        End Set
    End Property
    <Category("Appearance"), DefaultValue(""), Description("Defines the default font for editors document."), Bindable(False)> _
    Public Property DefaultFont() As String
        Get
            Return m_sDefaultFont
        End Get
        Set(ByVal Value As String)
            ' Applied through editSetDefaultFont during the LOADED handshake; EditSetDefaultFont
            ' changes it on a running editor as well.
            m_sDefaultFont = Value
        End Set
    End Property
    <Category("Appearance"), DefaultValue(""), Description("Defines the default font size for editors document."), Bindable(False)> _
    Public Property DefaultFontSize() As String
        Get
            Return m_sDefaultFontSize
        End Get
        Set(ByVal Value As String)
            m_sDefaultFontSize = Value

        End Set
    End Property
    <Category("Misc"), [Bindable](False), Description("Sets the base reference to which link urls are relative"), DefaultValue("")> _
    Public Property BaseReferenceLink() As String
        Get
            Return m_sBaseReferenceLink
        End Get
        Set(ByVal Value As String)
            ' The trimmed value is stored and sent as rpl on the next load; on a loaded page it
            ' also sets globalLinkPathRelative at once, so no reload is needed.
            Dim v As String = Trim(Value)
            m_sBaseReferenceLink = v
            If m_isLoaded Then
                Execute("globalLinkPathRelative='" & ScriptString(v) & "'")
            End If
        End Set
    End Property
    <Category("Misc"), [Bindable](False), Description("Sets the base reference to which image urls are relative"), DefaultValue("")> _
    Public Property BaseReferenceImage() As String
        Get
            Return m_sBaseReferenceImage
        End Get
        Set(ByVal Value As String)
            ' Image counterpart of BaseReferenceLink, using rpi and globalImagePathRelative.
            Dim v As String = Trim(Value)
            m_sBaseReferenceImage = v
            If m_isLoaded Then
                Execute("globalImagePathRelative='" & ScriptString(v) & "'")
            End If
        End Set
    End Property
    <Category("Appearance"), [Bindable](False), Description("Defines if the first row of a table is created with th tags."), DefaultValue(True)> _
    Public Property FirstTableRowIsHeader() As Boolean
        Get
            Return m_bFirstTableRowIsHeader
        End Get
        Set(ByVal Value As Boolean)
            ' A False value adds trh=0 to the query string on the next load; True adds nothing.
            m_bFirstTableRowIsHeader = Value
        End Set
    End Property
    <Category("Misc"), DefaultValue(""), Description("Set the license code here."), Bindable(False)> _
    Public Property LicenseKey() As String
        Get
            Return m_sLicenseKey
        End Get
        Set(ByVal Value As String)
            ' Read by checkLicense from InitEditor and Timer_Tick; once InitEditor has found the
            ' editor, a key set later affects only the evaluation timer's checks.
            m_sLicenseKey = Value
        End Set
    End Property
    <Category("Appearance"), [Bindable](False), Description("Turns syntax coloring on/off"), DefaultValue(True)> _
    Public Property HtmlSyntaxColoring() As Boolean
        Get
            Return m_bSyntaxColoring
        End Get
        Set(ByVal Value As Boolean)
            ' A False value adds sc=0 on the next load; this setter does not reload.
            m_bSyntaxColoring = Value
        End Set
    End Property
    <Category("Appearance"), Description("Turns read only mode on/off"), DefaultValue(False), [Bindable](False)> _
    Public Property [ReadOnly]() As Boolean
        Get
            Return m_bReadOnly
        End Get
        Set(ByVal Value As Boolean)
            ' Reload runs first; in read-only mode BuildParameters adds ro=1 and si=1 and turns
            ' menu, hierarchy bar, attribute area, ruler, side bar and status bar off.
            m_bReadOnly = Value
            Reload()
            If m_isLoaded Then
                If Value Then
                End If
            End If
        End Set
    End Property

    <Category("Appearance"), [Bindable](False), Description("Turns attribute area on/off"), DefaultValue(False)> _
    Public Property AttributeArea() As Boolean
        Get
            Return m_bAttributeArea
        End Get
        Set(ByVal Value As Boolean)
            m_bAttributeArea = Value
            Reload()
        End Set
    End Property
    <Category("Appearance"), [Bindable](False), Description("Turns document view on/off"), DefaultValue(True)> _
    Public Property DocumentView() As Boolean
        Get
            Return m_bDocumentView
        End Get
        Set(ByVal Value As Boolean)
            m_bDocumentView = Value
            Reload()
        End Set
    End Property
    <Browsable(False)> _
    Public ReadOnly Property ErrorMessage() As String
        Get
            ' Filled by the Catch blocks of ToolbarXMLPath and ClientInterface; nothing in this
            ' class clears it.
            Return m_sErrorMessage
        End Get
    End Property
    Public ReadOnly Property ReadyState() As Boolean
        Get
            ' Mirrors m_isLoaded, so it turns True only after the page reports LOADED.
            Return m_isLoaded
        End Get
    End Property
    <Category("Appearance"), [Bindable](False), Description("Used for passing code to toolbar script."), DefaultValue(0)> _
    Public Property CustomToolbarCode() As String
        Get
            Return m_sUserCode
        End Get
        Set(ByVal Value As String)
            ' Sent as-is as uc in the query string on the next load.
            m_sUserCode = Value
        End Set
    End Property
    <Category("Appearance"), [Bindable](False), Description("Turns hierarchy bar on/off."), DefaultValue(0)> _
    Public Property HierarchyBar() As Boolean
        Get
            Return m_bHierarchyBar
        End Get
        Set(ByVal Value As Boolean)
            m_bHierarchyBar = Value
            Reload()
        End Set
    End Property
    <Category("Appearance"), [Bindable](False), Description("Specifies if the editor gets focus after load."), DefaultValue(0)> _
    Public Property AutoFocus() As Boolean
        Get
            Return m_bAutofocus
        End Get
        Set(ByVal Value As Boolean)
            ' Sent as af on the next load; this setter does not reload.
            m_bAutofocus = Value

        End Set
    End Property
    <Category("Appearance"), [Bindable](False), Description("Specifies the location of the editor directory."), DefaultValue(0)> _
Public Property EditorDirectory() As String
        Get
            Return m_sInstallPath
        End Get
        Set(ByVal Value As String)
            m_sInstallPath = Value
            If Not m_sInstallPath = "" Then
                If Not m_sInstallPath.EndsWith("\") Then
                    m_sInstallPath = m_sInstallPath + "\"
                End If
            End If
        End Set
    End Property
    <Category("Appearance"), [Bindable](False), Description("Defines if the EDIT, HTML or PREVIEW area is active"), DefaultValue(0)> _
    Public Property Mode() As enMode
        Get
            ' Queries the page each time; before load this yields Edit, the default enMode value.
            Return GetMode()
        End Get
        Set(ByVal Value As enMode)
            ' The value is kept as the start mode, so a mode set before load is applied by
            ' EditorLoaded; SetMode itself returns at once until then.
            m_enStartMode = Value
            SetMode(Value)
        End Set
    End Property
    <Category("Appearance"), [Bindable](False), Description("Use Toolbar Designer(Internal) or Script in editor/config/config_toolbar.js (Script) or external toolbar (External) or a XML file (XML) for toolbar configuration."), DefaultValue(0)> _
Public Property ModeToolbar() As enToolbarConfiguration
        Get
            Return m_enToolbarConfig
        End Get
        Set(ByVal Value As enToolbarConfiguration)
            m_enToolbarConfig = Value
            ' Internal discards any stored toolbar XML and XML empties the internal toolbar
            ' string; either change reaches the page through Reload.
            If m_enToolbarConfig = enToolbarConfiguration.Internal Then
                m_sToolbarXML = ""
            End If
            If m_enToolbarConfig = enToolbarConfiguration.XML Then
                m_sToolbar = ""
            End If
            Reload()
        End Set
    End Property
    <Category("Misc"), [Bindable](False), Description("Turns menu on/off."), DefaultValue("")> _
Public Property Menu() As Boolean
        Get
            Return m_bMenu
        End Get
        Set(ByVal Value As Boolean)
            m_bMenu = Value
            Reload()
        End Set
    End Property
    <Category("Misc"), [Bindable](False), Description("Specifies if the body or the complete html document with header is displayed."), DefaultValue(0)> _
Public Property HtmlMode() As enHtmlMode
        Get
            Return m_enHtmlMode
        End Get
        Set(ByVal Value As enHtmlMode)
            ' Applied to a loaded page at once through SetHtmlMode and to later loads through hm
            ' in BuildParameters.
            m_enHtmlMode = Value
            SetHtmlMode(m_enHtmlMode)
        End Set
    End Property
    <Category("Misc"), [Bindable](False), Description("Loads a local HTML file."), DefaultValue("")> _
Public Property File() As String
        Get
            Return m_sFile
        End Get
        Set(ByVal Value As String)
            m_sFile = Trim(Value)
            ' Backslashes become forward slashes before the path goes to editLoad, e.g.
            ' C:\docs\a.html becomes C:/docs/a.html; Execute ignores the call before load, though
            ' the value is still stored.
            If Not Value = "" Then
                m_sFile = Replace(Value, "\", "/")
                Me.Execute("editLoad('" & ScriptString(m_sFile) & "')")
            End If
        End Set
    End Property
    <Category("Misc"), [Bindable](False), Description("Specifies what happens after pressing <RETURN> key."), DefaultValue(0)> _
    Public Property ReturnMode() As enReturnMode
        Get
            Return m_enReturnMode
        End Get
        Set(ByVal Value As enReturnMode)
            m_enReturnMode = Value
            Reload()
        End Set
    End Property
    <Category("Misc"), [Bindable](False), Description("Toolbar configuration for internal toolbar."), DefaultValue("")> _
    Public Property ConfigToolbar() As String
        Get
            Return m_sToolbar
        End Get
        Set(ByVal Value As String)
            ' Used only when ModeToolbar is Internal, where BuildParameters passes it as tb on the
            ' reload.
            m_sToolbar = Trim(Value)
            Reload()
        End Set
    End Property
    <Category("Appearance"), [Bindable](False), Description("Determines what kind of text is read from text property."), DefaultValue(0)> _
Public Property TextMode() As enTextMode
        Get
            Return m_textmode
        End Get
        Set(ByVal Value As enTextMode)
            m_textmode = Value
        End Set
    End Property
    <Category("Appearance"), [Bindable](False), Description("Sets the language for tooltips, context menus and dialogs."), DefaultValue(0)> _
    Public Property Language() As String
        Get
            Return m_sLanguage

        End Get
        Set(ByVal Value As String)
            ' The current content is captured before Reload so the page, which receives the
            ' language as lng, reopens with the same text.
            m_sLanguage = Trim(Value)
            m_sText = Text
            Reload()
        End Set
    End Property

    <Category("Appearance"), [Bindable](False), Description("Sets the toolbar style."), DefaultValue(enStyle.Style5)> _
Public Property Design() As enStyle
        Get
            Return m_enStyle
        End Get
        Set(ByVal Value As enStyle)
            m_enStyle = Value
            Reload()

        End Set
    End Property


    <Category("Misc"), [Bindable](True), Description("Sets and gets html content."), DefaultValue("")> _
    Public Overrides Property Text() As String
        Get
            ' Always asks the page for the content in the current TextMode instead of returning
            ' the cache; before load EditGetText gives "".
            m_sText = EditGetText()
            Return m_sText
        End Get
        Set(ByVal Value As String)
            ' The value is cached in m_sText so EditorLoaded can apply it if the page is not
            ' loaded yet, and the changed flag is cleared.
            m_sText = Value
            EditSetText(Value)
            m_bChanged = False
        End Set

    End Property
    <Browsable(False)> _
Public ReadOnly Property Document() As mshtml.HTMLDocument
        Get
            Try
                If m_isLoaded Then
                    ' The content lives in the inner frame with id pinEdit, so the returned
                    ' document is that frame's document, not Browser.Document; Nothing is returned
                    ' before load or if the lookup or a cast fails.
                    Return CType(CType(Browser.Document.DomDocument, mshtml.HTMLDocument).getElementById("pinEdit"), mshtml.HTMLIFrame).contentWindow.document
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Private objFtp As New clsFTP

    <Browsable(False)> _
    Public ReadOnly Property Ftp() As clsFTP
        Get
            Return objFtp
        End Get
    End Property
#End Region
#Region "Methods"
    ''' <summary>
    ''' Walks forward through the body text with findText, where the count 1 searches forward and
    ''' flag 4 asks for a case-sensitive match (0 for case-insensitive). Each hit is selected and
    ''' the selection cleared, then replaceText followed by the range's HTML read after clearing is
    ''' assigned to the range's text. Me.Document is Nothing before load, so the method needs a
    ''' loaded editor.
    ''' </summary>
    Public Sub EditReplaceText(ByVal searchText As String, ByVal replaceText As String, Optional ByVal CaseSensitive As Boolean = False)
        Dim htmlbody As mshtml.IHTMLBodyElement
        Dim textRange As mshtml.IHTMLTxtRange
        Dim doc As mshtml.HTMLDocument

        Dim strRangeHtml As String = ""

        doc = Me.Document
        htmlbody = doc.body
        textRange = htmlbody.createTextRange

        Do While textRange.findText(searchText, 1, IIf(CaseSensitive, 4, 0))
            textRange.select()
            If doc.selection.type.ToLower() <> "none" Then
                doc.selection.clear()
            End If
            strRangeHtml = textRange.htmlText
            textRange.text = replaceText & strRangeHtml

        Loop

    End Sub

    Public Sub EditStrikeThrough([value] As Boolean)
        Me.Execute("editStrikeThrough(" & IIf([value], "true", "false") & ")")
    End Sub

    Public Sub EditResetChanged()
        Me.Execute("editResetChanged()")
    End Sub
    Public Function EditGetSelectionType() As String
        ' Reads the inner document's selection type directly through MSHTML, with no script round
        ' trip.
        Return Me.Document.selection.type
    End Function

    ''' <summary>
    ''' Same __editData channel as the other getters, but with no Try, so a missing element or
    ''' non-numeric value raises an exception to the caller.
    ''' </summary>
    Public Function EditGetFocus() As Long
        Me.ExecuteScript("try {document.getElementById('__editData').value = editGetFocus();} catch(Error) {}")
        Return Me.Browser.Document.GetElementById("__editData").GetAttribute("value")
    End Function
    ''' <summary>
    ''' Starts at the active element and climbs parentElement until an anchor is found or the top is
    ''' passed, so a caret inside formatting nested in a link still counts. Errors count as no link.
    ''' </summary>
    Public Function EditIsLinkActive() As Boolean
        Try
            Dim element As mshtml.IHTMLElement = Me.EditGetActiveObject()
            Do While Not element Is Nothing
                If element.tagName.ToLower = "a" Then
                    Return True
                Else
                    element = element.parentElement
                End If
            Loop
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Same climb as EditIsLinkActive, returning the anchor itself or Nothing.
    ''' </summary>
    Public Function EditGetActiveLink() As HTMLAnchorElement
        Try
            Dim element As mshtml.IHTMLElement = Me.EditGetActiveObject()
            Do While Not element Is Nothing
                If element.tagName.ToLower = "a" Then
                    Return element
                Else
                    element = element.parentElement
                End If
            Loop
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' removeNode(True) removes the anchor together with its children, so the linked text goes as
    ''' well. With no active link the call on Nothing throws and False is returned.
    ''' </summary>
    Public Function EditRemoveActiveLink() As Boolean
        Try
            Dim selNode As mshtml.IHTMLDOMNode = Me.EditGetActiveLink
            selNode.removeNode(True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Wraps the selected HTML in an anchor with the temporary id __tmp_link, replaces the
    ''' selection with it and looks it up again to return the live element. The id is removed
    ''' afterwards so a later call's lookup finds only its own new anchor. Any failure yields
    ''' Nothing.
    ''' </summary>
    Public Function EditAddLink() As mshtml.HTMLAnchorElement
        Dim selHtml As String = Me.EditGetSelectedHtml()
        Dim a As mshtml.HTMLAnchorElement
        Try

            selHtml = "<a id='__tmp_link'>" & selHtml & "</a>"
            Me.Document.selection.clear()
            Me.EditInsertHtml(selHtml)
            a = Me.Document.getElementById("__tmp_link")
            a.removeAttribute("id", 1)
            Return a
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the element the user is working on: for a control selection the first selected
    ''' control, for a text selection the parent element of the range. Errors, including Document
    ''' being Nothing, are swallowed and give Nothing.
    ''' </summary>
    Public Function EditGetActiveObject() As Object
        Dim doc As mshtml.HTMLDocument = Me.Document
        Dim objActiveElement As mshtml.IHTMLElement = Nothing
        Dim objRange As mshtml.IHTMLTxtRange
        Dim objControlRange As mshtml.IHTMLControlRange

        Try

            Dim docSelectionType As String
            If Not doc.selection.type = "None" Then
                docSelectionType = doc.selection.type
                ' Test to see whether what is selected is a control.
                If docSelectionType = "Control" Then

                    objControlRange = doc.selection.createRange
                    If objControlRange Is Nothing Then Exit Try
                    objActiveElement = objControlRange.item(0)
                Else
                    ' Test to see whether what is selected is a text element.
                    objRange = doc.selection.createRange
                    If Not objRange Is Nothing Then
                        ' Return the IHTMLElement object represented by
                        ' the parentElement method.
                        objActiveElement = objRange.parentElement()
                    End If
                End If
            Else

                ' With no selection the caret still yields a collapsed text range, whose
                ' parentElement is the element containing the caret.
                Dim objRangeNoSel As mshtml.IHTMLTxtRange
                objRangeNoSel = doc.selection.createRange
                If Not objRangeNoSel Is Nothing Then
                    objActiveElement = objRangeNoSel.parentElement()
                End If
            End If

        Catch ex As Exception
        End Try
        Return objActiveElement
    End Function
    ''' <summary>
    ''' attributeName is inserted as a property path, e.g. "href" reads editGetActiveObject().href
    ''' and "style.color" works the same way; before load or on failure the result is "".
    ''' </summary>
    Public Function EditActiveObjectGetAttribute(ByVal attributeName As String) As String
        If m_isLoaded Then
            Try
                ExecuteScript("try{document.getElementById('__editData').value = editGetActiveObject()." & attributeName & ";} catch(Error) {}")
                Return Browser.Document.GetElementById("__editData").GetAttribute("value")
            Catch ex As Exception
                Return ""
            End Try
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Only the value goes through ScriptString, as a single-quoted literal; attributeName is used
    ''' as a property path as in EditActiveObjectGetAttribute.
    ''' </summary>
    Public Sub EditActiveObjectSetAttribute(ByVal attributeName As String, ByVal value As String)
        If m_isLoaded Then
            Try
                ExecuteScript("try {editGetActiveObject()." & attributeName & "='" & ScriptString(value) & "';} catch(Error) {}")
            Catch ex As Exception

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Each caret move here is followed by editSetFocus so the editing area has focus afterwards.
    ''' </summary>
    Public Sub EditSetCursorHome()
        Me.Execute("editSetCursorHome()")
        Me.Execute("editSetFocus()")
    End Sub
    Public Sub EditSetCursorEnd()
        Me.Execute("editSetCursorEnd()")
        Me.Execute("editSetFocus()")
    End Sub
    Public Sub EditCreateLink(ByVal link As String, Optional ByVal target As String = "", Optional ByVal title As String = "", Optional ByVal text As String = "", Optional ByVal html As String = "", Optional ByVal id As String = "")
        ' Every argument goes through ScriptString, which also escapes double quotes, so the
        ' double-quoted literals used here stay intact; omitted optional arguments are passed as
        ' "".
        Me.Execute("editCreateLink(" & Chr(34) & ScriptString(link) & Chr(34) & "," & Chr(34) & ScriptString(target) & Chr(34) & "," & Chr(34) & ScriptString(title) & Chr(34) & "," & Chr(34) & ScriptString(text) & Chr(34) & "," & Chr(34) & ScriptString(html) & Chr(34) & "," & Chr(34) & ScriptString(id) & Chr(34) & ")")
    End Sub

    ''' <summary>
    ''' The font values are stored before the call so a reload reapplies them in the LOADED
    ''' handshake; On Error Resume Next hides any failure.
    ''' </summary>
    Public Sub EditSetDefaultFont(ByVal font As String, ByVal fontsize As String)
        On Error Resume Next
        m_sDefaultFont = font
        m_sDefaultFontSize = fontsize
        Me.Execute("try {editSetDefaultFont('" & ScriptString(font) & "','" & ScriptString(fontsize) & "');} catch(Error) {}")
    End Sub

    ''' <summary>
    ''' The URL is HTML-encoded into the src attribute, the img is inserted with the temporary id
    ''' __img, fetched back and the id removed, as EditAddLink does with its anchor. AfterImageAdd
    ''' handlers receive the live element before it is returned; failures give Nothing.
    ''' </summary>
    Public Function EditAddImage(ByVal url As String) As Object
        Dim selHtml As String = Me.EditGetSelectedHtml()
        Dim img As mshtml.HTMLImg
        Try
            selHtml = "<img id='__img' src='" & Net.WebUtility.HtmlEncode(url) & "' border=0>"
            Me.Document.selection.clear()
            Me.EditInsertHtml(selHtml)
            img = Me.Document.getElementById("__img")
            img.removeAttribute("id", 1)
            RaiseEvent AfterImageAdd(Me, img)
            Return img
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

#Region "Editor Commands"

    ''' <summary>
    ''' The commands in this region each forward one script call through Execute, so they are silent
    ''' no-ops before the page has loaded.
    ''' </summary>
    Public Sub EditClear()
        Me.Execute("editNew()")
    End Sub
    Public Sub EditSearch()
        Me.Execute("editSearch()")
    End Sub
    Public Sub EditPrint()
        Me.Execute("editPrint()")
    End Sub
    Public Sub EditCut()
        Me.Execute("editCut()")
    End Sub
    Public Sub EditCopy()
        Me.Execute("editCopy()")
    End Sub
    Public Sub EditPaste()
        Me.Execute("editPaste()")
    End Sub
    Public Sub EditPasteFromWord()
        Me.Execute("editPasteWord()")
    End Sub
    Public Sub EditUndo()
        Me.Execute("editUndo()")
    End Sub
    Public Sub EditRedo()
        Me.Execute("editRedo()")
    End Sub
    Public Sub EditInsertLink()
        Me.Execute("editLink()")
    End Sub
    Public Sub EditInsertAnchor()
        Me.Execute("editInsertObject('ANCHOR')")
    End Sub
    Public Sub EditInsertTable(ByVal rows As Integer, ByVal columns As Integer)
        ' rows and columns are inserted as plain numbers, e.g. 3 and 4 give editCreateTable(3,4).
        Me.Execute("editCreateTable(" & rows & "," & columns & ")")
    End Sub
    ''' <summary>
    ''' EditInsertRowBefore and EditInsertColumnBefore pass 0; the After variants pass 1.
    ''' </summary>
    Public Sub EditInsertRowBefore()
        Me.Execute("__editInsertRow(0)")
    End Sub
    Public Sub EditInsertRowAfter()
        Me.Execute("__editInsertRow(1)")
    End Sub
    Public Sub EditDeleteRow()
        Me.Execute("__editDeleteRow()")
    End Sub
    Public Sub EditInsertColumnBefore()
        Me.Execute("__editInsertColumn(0)")
    End Sub
    Public Sub EditInsertColumnAfter()
        Me.Execute("__editInsertColumn(1)")
    End Sub
    Public Sub EditDeleteColumn()
        Me.Execute("__editDeleteColumn()")
    End Sub
    Public Sub EditRowSpan()
        Me.Execute("__editRowSpan()")
    End Sub
    Public Sub EditColumnSpan()
        Me.Execute("__editColSpan()")
    End Sub
    Public Sub EditDivideCell()
        Me.Execute("__editDivideCell()")
    End Sub

    ''' <summary>
    ''' SpecialCharacter has its own script call; every other value is passed by number, e.g. Image
    ''' gives editProperties(3).
    ''' </summary>
    Public Sub EditShowDialog(ByVal DialogType As enDialogType)
        If DialogType = enDialogType.SpecialCharacter Then
            Me.Execute("editChar()")
        Else
            Me.Execute("editProperties(" & DialogType & ")")
        End If
    End Sub

    ''' <summary>
    ''' These numbers are what editProperties receives; SpecialCharacter is handled before that
    ''' call.
    ''' </summary>
    Public Enum enDialogType
        Table = 0
        [Cell] = 2
        Image = 3
        Page = 4
        SpecialCharacter = 100
    End Enum

    ''' <summary>
    ''' GetMode and SetMode translate these values to and from the page's EDIT, HTML and PREVIEW
    ''' strings.
    ''' </summary>
    Public Enum enMode As Integer
        Edit = 0
        HTML = 1
        Preview = 2
    End Enum

    Public Sub EditLineSpacing(ByVal value As Integer)
        Me.Execute("editLineSpacing(" & value & ")")
    End Sub

    Public Sub EditDisplayFormat(ByVal [value] As Boolean)
        Me.Execute("editShowSpecialChar(" & IIf([value], "true", "false") & ")")
    End Sub
    Public Sub EditInsertRule()
        Me.Execute("editInsertObject('RULE')")
    End Sub
    Public Sub EditInsertPageBreak()
        Me.Execute("editInsertObject('PAGEBREAK')")
    End Sub
    Public Sub EditInsertParagraph()
        Me.Execute("editParagraph()")
    End Sub
    Public Sub EditSetStyle(ByVal Style As String)
        ' STANDARD is mapped to an empty style name; any other name is escaped and passed on.
        If Style = "STANDARD" Then
            Me.Execute("editSetStyle('')")
        Else
            Me.Execute("editSetStyle('" & ScriptString(Style) & "')")
        End If

    End Sub
    Public Sub EditSetFormat(ByVal Format As String)
        ' NORMAL sets the Normal format and then also removes inline formatting with a second
        ' call.
        If Format = "NORMAL" Then
            Me.Execute("editFormat('Normal')")
            Me.Execute("editRemoveFormat()")
        Else
            Me.Execute("editFormat('" & ScriptString(Format) & "')")
        End If
    End Sub
    Public Sub EditSetFont(ByVal Font As String)
        Me.Execute("editFont('" & ScriptString(Font) & "')")
    End Sub
    Public Sub EditSetFontSize(ByVal FontSize As String)
        Me.Execute("editFontSize('" & ScriptString(FontSize) & "')")
    End Sub
    Public Sub EditBold([value] As Boolean)
        ' The Boolean becomes a bare true or false script literal; the other toggles below follow
        ' the same pattern.
        Me.Execute("editBold(" & IIf([value], "true", "false") & ")")
    End Sub
    Public Sub EditItalic([value] As Boolean)
        Me.Execute("editItalic(" & IIf([value], "true", "false") & ")")
    End Sub
    Public Sub EditUnderline([value] As Boolean)
        Me.Execute("editUnderline(" & IIf([value], "true", "false") & ")")
    End Sub
    Public Sub EditSuperscript([value] As Boolean)
        Me.Execute("editSuperscript(" & IIf([value], "true", "false") & ")")
    End Sub
    Public Sub EditSubscript([value] As Boolean)
        Me.Execute("editSubscript(" & IIf([value], "true", "false") & ")")
    End Sub
    Public Sub EditJustifyLeft()
        Me.Execute("editJustifyLeft()")
    End Sub
    Public Sub EditJustifyCenter()
        Me.Execute("editJustifyCenter()")
    End Sub
    Public Sub EditJustifyRight()
        Me.Execute("editJustifyRight()")
    End Sub
    Public Sub EditJustifyFull()
        Me.Execute("editJustifyFull()")
    End Sub
    Public Sub EditOrderedList()
        Me.Execute("editOrderedList()")
    End Sub
    Public Sub EditUnOrderedList()
        Me.Execute("editUnorderedList()")
    End Sub
    Public Sub EditIndent()
        Me.Execute("editIndent()")
    End Sub
    Public Sub EditOutdent()
        Me.Execute("editOutdent()")
    End Sub
    Public Sub EditFontColor(ByVal Color As String)
        Me.Execute("editColor('" & ScriptString(Color) & "')")
    End Sub
    Public Sub EditBackgroundColor(ByVal Color As String)
        Me.Execute("editBackColor('" & ScriptString(Color) & "')")
    End Sub
    Public Sub EditZoom(ByVal value As String)
        Me.Execute("editZoom('" & ScriptString(value) & "')")
    End Sub

    Public Sub EditInsertForm()
        Me.Execute("editInsertObject('FORM')")
    End Sub
    Public Sub EditInsertLabel()
        Me.Execute("editInsertObject('LABEL')")
    End Sub
    Public Sub EditInsertButton()
        Me.Execute("editInsertObject('BUTTON')")
    End Sub
    Public Sub EditInsertInput()
        Me.Execute("editInsertObject('INPUT')")
    End Sub
    Public Sub EditInsertCheckBox()
        Me.Execute("editInsertObject('CHECK')")
    End Sub
    Public Sub EditInsertOption()
        Me.Execute("editInsertObject('OPTION')")
    End Sub
    Public Sub EditInsertCombo()
        Me.Execute("editInsertObject('COMBO')")
    End Sub
    Public Sub EditInsertListbox()
        Me.Execute("editInsertObject('LISTBOX')")
    End Sub
    Public Sub EditInsertArea()
        Me.Execute("editInsertObject('AREA')")
    End Sub
    Public Sub EditInsertHiddenField()
        Me.Execute("editInsertObject('HIDDEN')")
    End Sub
    Public Sub EditInsertDiv()
        Me.Execute("editInsertObject('DIV')")
    End Sub
    Public Sub EditInsertIframe()
        Me.Execute("editInsertObject('IFRAME')")
    End Sub
    Public Sub EditSetAbsolutePosition()
        Me.Execute("editAbsolute()")
    End Sub
    Public Sub EditSelectAll()
        Me.Execute("editSelectAll()")
    End Sub
    Public Enum enClean
        Styles = 0
        Classes = 1
        Others = 2
    End Enum
    Public Sub EditClean(ByVal CleanMode As enClean)
        ' Passed by number, e.g. Classes gives editClean(1).
        Me.Execute("editClean(" & CleanMode & ")")
    End Sub
#End Region

    ''' <summary>
    ''' Gate for nearly every command: before load it returns False without touching the browser,
    ''' otherwise it returns whether execScript ran without a .NET exception.
    ''' </summary>
    Public Overloads Function Execute(ByVal FunctionName As String) As Boolean
        If m_isLoaded Then
            Return ExecuteScript(FunctionName)
        End If
    End Function

    ''' <summary>
    ''' Shows the page setup dialog of the editor browser; ClientInterface calls it for PRINTSETUP.
    ''' </summary>
    Public Sub PrintSetup()
        Me.Browser.ShowPageSetupDialog()
    End Sub

    ''' <summary>
    ''' Turns the script-side checker on or off; both calls sit in a script try block, so script
    ''' errors are swallowed.
    ''' </summary>
    Public Sub SpellRun(ByVal value As Boolean)

        If m_isLoaded Then
            If value Then
                ExecuteScript("try {editSpell(true)} catch(e) {}")
            Else
                ExecuteScript("try {editSpell(false)} catch(e) {}")
            End If
        End If
    End Sub

    Public Sub SpellClear()
        If m_isLoaded Then
            ExecuteScript("try {editSpellClear();} catch(Error) {}")
        End If
    End Sub
    ''' <summary>
    ''' Round trip: the body HTML is read from the page, checked by m_objSpell and, when there are
    ''' suggestions, written back with the checker's output while the caret is kept through a
    ''' marker. Returns False only for a missing or invalid dictionary path or an exception.
    ''' </summary>
    Public Function Spell() As Boolean
        Try
            Dim txt As String
            Dim newText As String = ""
            Dim sug As String = ""



            If Me.DictionaryPath = "" Then
                MsgBox("The dictionary path has not been set !")
                Return False
            End If

            ' The checker object is created and configured once and then reused until SpellOff;
            ' the script is told the delay and whether a user dictionary exists at the same
            ' moment.
            If Not m_isDictionarySet Then
                m_objSpell = New Solberix.Components.Web.pinEdit.Spell.pinEditSpell()

                Dim di As New DirectoryInfo(Me.DictionaryPath)
                If Not di.Exists Then
                    MsgBox("Spell Dictionary Path is not valid: " & Me.DictionaryPath, vbCritical, "pinEdit")
                    Return False
                Else
                    m_objSpell.DictionaryPath = Me.DictionaryPath
                    If Not Me.UserDictionaryPath = "" Then
                        m_objSpell.UserDictionaryPath = Me.UserDictionaryPath
                    End If
                    ' Both values are sent only here, so later changes to SpellDelay or
                    ' UserDictionaryPath need SpellOff before they reach the page.
                    ExecuteScript("try {editSpellDelay(" & Me.SpellDelay & ");} catch(Error) {}")
                    ExecuteScript("try{editSpellAdd(" & IIf(Not Me.UserDictionaryPath = "", "true", "false") & ");} catch(Error) {}")
                    m_objSpell.LicenseKey = "SPELL-LICENSE-KEY"
                    m_isDictionarySet = True
                End If
            End If

            ' The marker is placed before the body is replaced so editSetCursorToMarker can
            ' restore the caret afterwards.
            ExecuteScript("try{editMarkCursorPosition();} catch(Error) {}")
            ExecuteScript("try {document.getElementById('__editData').value = editGetHtmlBody();} catch(E) {}")
            txt = Browser.Document.GetElementById("__editData").GetAttribute("value")

            'workaround for layout bug in IE: htmlentity &amp; used for horizontal ruler in document view
            txt = txt.Replace("&amp;", "--------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------")
            newText = m_objSpell.spell(txt)
            'workaround for layout bug in IE
            newText = newText.Replace("--------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------", "&amp;")

            sug = m_objSpell.Suggestions()
            ' With no suggestions the editor content is left untouched and True is returned.
            If sug = "" Then
                Return True
            End If

            ' Suggestions go to the page through __editData, avoiding any escaping.
            Browser.Document.GetElementById("__editData").SetAttribute("value", sug)
            ExecuteScript("try{editSpellSuggestions(document.getElementById('__editData').value);} catch(Error) {}")

            ' Replaces the whole body of the inner document, which is why the caret marker was set
            ' first.
            Document.body.innerHTML = newText
            ExecuteScript("try{editSetCursorToMarker();} catch(Error) {}")

        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Called for SPELLADD with the word the page has placed in __editData; SpellIgnore works the
    ''' same way for SPELLIGNORE.
    ''' </summary>
    Private Sub SpellAdd(ByVal sWord As String)
        m_objSpell.addWord(sWord)
    End Sub
    Private Sub SpellIgnore(ByVal sWord As String)
        m_objSpell.IgnoreAll(sWord)
    End Sub
    ''' <summary>
    ''' Dropping the checker and clearing m_isDictionarySet forces the next Spell call to create and
    ''' configure a new one.
    ''' </summary>
    Private Sub SpellOff()
        Try
            ExecuteScript("try {globalSpellByType = false;} catch(Error) {}")
            m_objSpell = Nothing
            m_isDictionarySet = False
        Catch ex As Exception
            ' ignore errors
        End Try

    End Sub

    ''' <summary>
    ''' Builds a print preview: symbols and contenteditable are removed so the snapshot shows the
    ''' plain document, the inner document's HTML is written as UTF-8 to prv.html in the temp
    ''' folder, and BrowserPreview loads it; its DocumentCompleted handler then starts
    ''' TimerPreviewDelay, which opens the print preview dialog.
    ''' </summary>
    Public Sub EditPreview()
        Dim pr As String = ""
        Try
            ExecuteScript("try{__editHideSymbols();} catch(Error) {}")
            ExecuteScript("try{getDoc().body.removeAttribute('contenteditable','',0);} catch(Error) {}")
            pr = Document.documentElement.outerHTML
            ' Symbols are shown again right after the snapshot, before any file work that could
            ' fail.
            ExecuteScript("try{__editShowSymbols();} catch(Error) {}")
            Dim tmp As String = System.IO.Path.GetTempPath
            If tmp.EndsWith("\") = False Then
                tmp = tmp & "\"
            End If
            log("EditPreview path: " & tmp)
            ' The file is overwritten on each call, so there is one preview file per temp folder.
            Dim objStreamWriter As StreamWriter = New StreamWriter(tmp & "prv.html", False, System.Text.Encoding.UTF8)
            objStreamWriter.Write(pr)
            objStreamWriter.Close()
            log("EditPreview temp file created")
            BrowserPreview.Navigate(tmp & "prv.html")

        Catch ex As Exception
            log("EditPreview error: " & ex.Message)
        Finally
            ' Runs in Finally so editing is switched back on even when writing or navigating
            ' fails.
            ExecuteScript("try{getDoc().body.contentEditable = true;} catch(Error) {}")
        End Try

    End Sub

    ''' <summary>
    ''' The HTML passes through __editData instead of a script literal, so it needs no escaping;
    ''' nothing happens before load.
    ''' </summary>
    Public Function EditInsertHtml(ByVal html As String) As Boolean
        On Error Resume Next

        If m_isLoaded Then
            Browser.Document.GetElementById("__editData").SetAttribute("value", html)
            ExecuteScript("try{editInsertHtml(document.getElementById('__editData').value);} catch(Error) {}")
        End If

    End Function

    ''' <summary>
    ''' Same handover as EditInsertHtml, but the script receives it through editInsertText.
    ''' </summary>
    Public Function EditInsertText(ByVal text As String) As Boolean
        On Error Resume Next
        If m_isLoaded Then
            Browser.Document.GetElementById("__editData").SetAttribute("value", text)
            ExecuteScript("try{editInsertText(document.getElementById('__editData').value);} catch(Error) {}")
        End If

    End Function



    ''' <summary>
    ''' Reads whatever __editData holds after editGetSelectedText runs; the script call here does
    ''' not assign the element itself. Errors are ignored by On Error Resume Next.
    ''' </summary>
    Public Function EditGetSelectedText() As String
        On Error Resume Next
        If m_isLoaded Then
            ExecuteScript("try{editGetSelectedText();} catch(Error) {}")
            EditGetSelectedText = Browser.Document.GetElementById("__editData").GetAttribute("value")
        Else
            EditGetSelectedText = ""
        End If
    End Function

    ''' <summary>
    ''' Same pattern as EditGetSelectedText for the selection's HTML; EditAddLink and EditAddImage
    ''' call it first.
    ''' </summary>
    Public Function EditGetSelectedHtml() As String
        On Error Resume Next
        If m_isLoaded Then
            ExecuteScript("try{editGetSelectedHtml();} catch(Error) {}")
            EditGetSelectedHtml = Browser.Document.GetElementById("__editData").GetAttribute("value")
        Else
            EditGetSelectedHtml = ""
        End If

    End Function

    'Setting up the browser object and pass the parameters
    Public Sub Initialize()
        ' Clearing both flags lets InitEditor look for the editor file again and show the
        ' missing-file message again; the debug hint in the ParentChanged handler asks for this
        ' call at the end of form load.
        m_bEditorFound = False
        m_bEditorMissingShown = False
        InitEditor()

    End Sub

    ''' <summary>
    ''' Once m_bEditorFound is True every later call, whether from the Paint handlers, TimerInit or
    ''' Initialize, returns without work; only Initialize resets the flag.
    ''' </summary>
    Private Sub InitEditor()
        Dim strParameters As String = ""
        Dim strPath As String
        log("Init1: " & m_bEditorFound)

        Try
            If Not m_bEditorFound Then

                ' A failing license check starts the evaluation Timer; a passing one clears
                ' m_bIsEvaluation, which later decides whether INIT calls __editSev.
                If checkLicense() = False Then
                    Timer.Enabled = True
                Else
                    m_bIsEvaluation = False
                End If


                strParameters = BuildParameters()

                log("Init2: Parameter:" & strParameters)


                log("Init3: " & m_sInstallPath)
                ' With EditorDirectory set, the page file is looked up there and its absence
                ' reported once in a message box.
                If m_sInstallPath <> "" Then

                    log("Init4: " & m_sInstallPath & "editor\pinEdit.html")
                    strPath = m_sInstallPath & "editor\pinEdit.html"
                    Dim fi As New FileInfo(strPath)

                    If fi.Exists Then
                        strPath = strPath.Replace("\", "/")
                        strPath = strPath.Replace(" ", "%20")
                        strParameters = strParameters.Replace(" ", "%20")
                        log("Init5: file:///" & strPath & strParameters)
                        Browser.Navigate("file:///" & strPath & strParameters)
                        m_bEditorFound = True
                    ElseIf Not m_bEditorMissingShown Then
                        MsgBox("Could not find pinEdit core file at: " & strPath)
                        m_bEditorMissingShown = True

                    End If

                ElseIf m_sInstallPath = "" Then
                    ' Without EditorDirectory the folder of the entry assembly is used; here the
                    ' missing-file message appears only in DebugMode, and exceptions are
                    ' swallowed.
                    Try
                        strPath = [Assembly].GetEntryAssembly.Location
                        strPath = strPath.Substring(0, strPath.LastIndexOf("\"))
                        Dim fi As New FileInfo(strPath & "\editor\pinEdit.html")
                        If fi.Exists Then

                            strPath = strPath.Replace("\", "/")
                            strPath = strPath.Replace(" ", "%20")
                            strParameters = strParameters.Replace(" ", "%20")
                            log("Init6: file:///" & strPath & "/editor/pinEdit.html" & strParameters)
                            Browser.Navigate("file:///" & strPath & "/editor/pinEdit.html" & strParameters)
                            m_bEditorFound = True
                        Else
                            If Me.DebugMode And Not m_bEditorMissingShown Then
                                MsgBox("Could not find pinEdit core file at: " & strPath & "\editor\pinEdit.html")
                                m_bEditorMissingShown = True
                            End If
                            m_bEditorFound = False
                        End If

                    Catch ex As Exception
                    End Try
                End If
            End If
        Catch ex As Exception
            log("Init10: " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Re-navigates a loaded page so changed query parameters take effect. The current text is
    ''' saved first, and EditorLoaded writes it back when the new page reports LOADED. Before load
    ''' it does nothing.
    ''' </summary>
    Private Sub Reload()
        If m_isLoaded Then
            m_sText = Text
            Dim strPath As String
            Dim strParameters = BuildParameters()

            If m_sInstallPath <> "" Then
                ' This branch navigates to the folder path as it stands, without the file URL
                ' conversion InitEditor applies.
                Browser.Navigate(m_sInstallPath & "editor/pinEdit.html" & strParameters)
                m_bEditorFound = True
            ElseIf m_sInstallPath = "" Then
                Try
                    strPath = [Assembly].GetEntryAssembly.Location
                    strPath = strPath.Substring(0, strPath.LastIndexOf("\"))
                    Dim fi As New FileInfo(strPath & "\editor\pinEdit.html")
                    If fi.Exists Then


                        strPath = strPath.Replace("\", "/")
                        Browser.Navigate("file:///" & strPath & "/editor/pinEdit.html" & strParameters)
                        m_bEditorFound = True


                    End If

                Catch ex As Exception
                End Try
            End If

        End If
    End Sub

    ''' <summary>
    ''' Builds the query string the editor page reads. With default settings it is
    ''' ?lng=EN&amp;style=5&amp;af=0&amp;hm=2&amp;dv=1, then tb with the internal toolbar string,
    ''' then
    ''' &amp;me=1&amp;hb=1&amp;aa=0&amp;ru=1&amp;sib=1&amp;stb=1&amp;um=1&amp;rm=wp&amp;dow=794.
    ''' Values are appended as they stand; only InitEditor later replaces spaces with %20.
    ''' </summary>
    Private Function BuildParameters() As String
        Dim strParameters As String = ""

        ' Enum values concatenate as their numbers, so Style5 gives style=5.
        strParameters = "?lng=" & Language & "&style=" & Design

        strParameters = strParameters & "&af=" & IIf(AutoFocus, "1", "0")
        strParameters = strParameters & "&hm=" & IIf(HtmlMode = enHtmlMode.All, "2", "1")
        strParameters = strParameters & "&dv=" & IIf(DocumentView, "1", "0")

        ' Read-only overrides the layout properties and hides menu, hierarchy bar, attribute area,
        ' ruler, side bar and status bar whatever their settings; si=1 is also what External
        ' toolbar mode sends.
        If m_bReadOnly Then
            strParameters = strParameters & "&ro=1"
            strParameters = strParameters & "&si=1"
            strParameters = strParameters & "&me=0"
            strParameters = strParameters & "&hb=0"
            strParameters = strParameters & "&aa=0"
            strParameters = strParameters & "&ru=0"
            strParameters = strParameters & "&sib=0"
            strParameters = strParameters & "&stb=0"
        Else

            If ModeToolbar = enToolbarConfiguration.External Then
                strParameters = strParameters & "&si=1"
            End If

            ' The internal toolbar string is sent only in Internal mode and only when it is not
            ' empty.
            If ModeToolbar = enToolbarConfiguration.Internal And ConfigToolbar <> "" Then
                strParameters = strParameters & "&tb=" & ConfigToolbar
            End If

            strParameters = strParameters & "&me=" & IIf(Menu, "1", "0")
            strParameters = strParameters & "&hb=" & IIf(HierarchyBar, "1", "0")
            strParameters = strParameters & "&aa=" & IIf(AttributeArea, "1", "0")
            strParameters = strParameters & "&ru=" & IIf(Ruler, "1", "0")
            strParameters = strParameters & "&sib=" & IIf(SideBar, "1", "0")
            strParameters = strParameters & "&stb=" & IIf(StatusBar, "1", "0")
        End If

        If UserMode = enUserMode.HTMLEditor Then
            strParameters = strParameters & "&um=0"
        Else
            strParameters = strParameters & "&um=1"
        End If
        If m_sUserCode <> "" Then
            strParameters = strParameters & "&uc=" & m_sUserCode
        End If
        ' Flags that default to True are sent only when turned off, as trh=0 and sc=0.
        If m_bFirstTableRowIsHeader = False Then
            strParameters = strParameters & "&trh=0"
        End If
        If m_bSyntaxColoring = False Then
            strParameters = strParameters & "&sc=0"
        End If

        If m_sBaseReferenceLink <> "" Then
            strParameters = strParameters & "&rpl=" & m_sBaseReferenceLink
        End If
        If m_sBaseReferenceImage <> "" Then
            strParameters = strParameters & "&rpi=" & m_sBaseReferenceImage
        End If

        ' HTML and Preview both become sm=s; the exact mode is applied later by EditorLoaded.
        If (m_enStartMode = enMode.HTML) Or (m_enStartMode = enMode.Preview) Then
            strParameters = strParameters & "&sm=s"
        End If

        ' In HTMLEditor mode dv is appended a second time with the same value.
        If UserMode = enUserMode.HTMLEditor Then
            If DocumentView Then
                strParameters = strParameters & "&dv=" & "1"
            Else
                strParameters = strParameters & "&dv=" & "0"
            End If
        End If

        If ReturnMode = enReturnMode.BR Then
            strParameters = strParameters & "&rm=br"
        ElseIf ReturnMode = enReturnMode.P Then
            strParameters = strParameters & "&rm=p"
        ElseIf ReturnMode = enReturnMode.WP Then
            strParameters = strParameters & "&rm=wp"
        End If

        ' Pixel adds nothing; mm gives ruu=1 and Inches ruu=2.
        If RulerUnit <> enRulerUnit.Pixel Then
            strParameters = strParameters & "&ruu=" & RulerUnit
        End If
        If DocumentWidth <> "" Then
            strParameters = strParameters & "&dow=" & DocumentWidth
        End If

        If m_sToolbarXML <> "" Then
            strParameters = strParameters & "&tbx=1"
        End If

        Dim strColor As String
        ' The Load handler sets BackColor to Empty, so tbc is sent only when a colour is set
        ' afterwards and it is neither the Control system colour nor white. A named colour is sent
        ' by name, e.g. tbc=Red.
        If Me.BackColor.Equals(System.Drawing.Color.Empty) = False Then
            If Me.BackColor.Name.ToLower <> "control" Then
                If Me.BackColor.IsKnownColor Then
                    strParameters = strParameters & "&tbc=" & Me.BackColor.Name

                Else
                    ' An unnamed colour's Name is its ARGB hex, e.g. ff336699, so the last six
                    ' characters give tbc=336699.
                    strColor = Strings.Right(Me.BackColor.Name, 6)
                    If strColor.ToLower <> "ffffff" Then
                        strParameters = strParameters & "&tbc=" & strColor

                    End If
                End If
            End If
        End If

        If Me.FontSizeType = enFontSizeType.px Then
            strParameters = strParameters & "&fst=px"
        End If

        If DebugMode Then
            strParameters = strParameters & "&dbm=1"
        End If

        Return strParameters

    End Function

    ''' <summary>
    ''' Sets up the browser and starts TimerInit instead of navigating here, so the first InitEditor
    ''' call comes on the timer tick after Load.
    ''' </summary>
    Private Sub pinEditWinFormControl_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Me.BackColor = System.Drawing.Color.Empty
            Browser.Left = 0
            Browser.Top = 0
            Browser.IsWebBrowserContextMenuEnabled = False
            ' Exposes this control to page script through window.external, which is how the page
            ' reaches ClientInterface and the other public members.
            Browser.ObjectForScripting = Me
            'True : Script errors will no longer result in the display of a modal dialog box.
            Browser.ScriptErrorsSuppressed = True
            Browser.WebBrowserShortcutsEnabled = True

            m_bLoadDone = True
            TimerInit.Enabled = True
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Each text mode has its own script getter and the result comes back through __editData;
    ''' before load, or on an error, the result is "".
    ''' </summary>
    Private Function EditGetText() As String
        Dim txt As String = ""
        If m_isLoaded Then
            Try
                If m_textmode = enTextMode.HTML Then
                    ExecuteScript("try {document.getElementById('__editData').value = editGetHtml();} catch(E) {}")
                    txt = Browser.Document.GetElementById("__editData").GetAttribute("value")
                End If
                If m_textmode = enTextMode.Text Then
                    ExecuteScript("try {document.getElementById('__editData').value = editGetText();} catch(E) {}")
                    txt = Browser.Document.GetElementById("__editData").GetAttribute("value")
                End If
                If m_textmode = enTextMode.XHTML Then
                    ExecuteScript("try {document.getElementById('__editData').value = editGetXHtml();} catch(E) {}")
                    txt = Browser.Document.GetElementById("__editData").GetAttribute("value")
                End If
                If m_textmode = enTextMode.HTMLBody Then
                    ExecuteScript("try {document.getElementById('__editData').value = editGetHtmlBody();} catch(E) {}")
                    txt = Browser.Document.GetElementById("__editData").GetAttribute("value")
                End If
                If m_textmode = enTextMode.XHtmlBody Then
                    ExecuteScript("try {document.getElementById('__editData').value = editGetXHtmlBody();} catch(E) {}")
                    txt = Browser.Document.GetElementById("__editData").GetAttribute("value")
                End If
            Catch ex As Exception

            End Try
        End If
        Return txt
    End Function

    ''' <summary>
    ''' The content goes through __editData and editSetHtml reads it from there, so large HTML needs
    ''' no escaping; nothing happens before load.
    ''' </summary>
    Private Sub EditSetText(ByVal text As String)
        If m_isLoaded Then
            Try
                Browser.Document.GetElementById("__editData").SetAttribute("value", text)
                ExecuteScript("try {editSetHtml(document.getElementById('__editData').value);} catch(E) {}")
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' All maps to 2 and Body to 1, the same numbers BuildParameters sends as hm.
    ''' </summary>
    Private Sub SetHtmlMode(ByVal sHtmlMode As enHtmlMode)
        On Error Resume Next

        If m_isLoaded Then
            Dim mode As String
            If sHtmlMode = enHtmlMode.All Then
                mode = "2"
            Else
                mode = "1"
            End If
            ExecuteScript("try{editSetHtmlMode(" & mode & ");} catch(Error) {}")
        End If

    End Sub
    Private Function GetMode() As enMode
        Dim sMode As String = ""
        If m_isLoaded Then
            Try
                ExecuteScript("try{document.getElementById('__editData').value = editGetMode();} catch(Error) {}")
                sMode = Browser.Document.GetElementById("__editData").GetAttribute("value")
            Catch ex As Exception
            End Try
        End If

        ' Any other reply, including the empty string before load or after an error, leaves the
        ' result at its default, enMode.Edit.
        Select Case sMode
            Case "EDIT"
                GetMode = enMode.Edit
            Case "HTML"
                GetMode = enMode.HTML
            Case "PREVIEW"
                GetMode = enMode.Preview
        End Select
    End Function

    ''' <summary>
    ''' Toolbars are hidden for HTML and Preview and shown for Edit unless the toolbar is External;
    ''' then editSetMode switches the view, and for Edit the script's active mode is set as well.
    ''' Example: Preview becomes PREVIEW, the three toolbars are hidden and editSetMode('PREVIEW')
    ''' runs.
    ''' </summary>
    Private Sub SetMode(ByVal [value] As enMode)
        Dim sMode As String = ""
        If Not m_isLoaded Then Exit Sub

        If value = enMode.Edit Then
            sMode = "EDIT"
        End If
        If value = enMode.HTML Then
            sMode = "HTML"
        End If
        If value = enMode.Preview Then
            sMode = "PREVIEW"
        End If

        If Not ModeToolbar = enToolbarConfiguration.External Then

            If sMode = "HTML" Or sMode = "PREVIEW" Then
                Execute(" editSetToolbarVisible('TOP',false);" &
                                                    "editSetToolbarVisible('BOTTOM',false);" &
                                                    "editSetToolbarVisible('LEFT',false)")
            Else
                Execute(" editSetToolbarVisible('TOP',true);" &
                                              "editSetToolbarVisible('BOTTOM',true);" &
                                              "editSetToolbarVisible('LEFT',true)")
            End If
        End If

        Execute("editSetMode('" & sMode & "')")

        If Not ModeToolbar = enToolbarConfiguration.External Then

            If sMode = "EDIT" Then
                ' Activate active mode also in script
                Me.Execute("editSetActiveMode('" & sMode & "')")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Completes startup when the page reports LOADED: marks the control loaded, pushes any cached
    ''' text, raises Ready, then applies a start mode of HTML or Preview. Errors in these steps are
    ''' swallowed so the key-press hook is still attached.
    ''' </summary>
    Private Sub EditorLoaded()
        Try

            m_isLoaded = True

            ' Text set before load, or saved by Reload, is applied here; an empty cache leaves the
            ' page's own content.
            If m_sText <> "" Then
                EditSetText(m_sText)
            End If

            ' Ready is raised after the text is in place but before the start mode is switched.
            RaiseEvent Ready(Me)

            If m_enStartMode = enMode.HTML Then
                Me.Mode = enMode.HTML
            End If
            If m_enStartMode = enMode.Preview Then
                Me.Mode = enMode.Preview
            End If


        Catch ex As Exception

        End Try
        Try
            ' The handler is attached to the inner document, so Document_onkeypress sees keys
            ' typed in the editing area; failure to attach is ignored.
            AddHandler CType(Me.Document, mshtml.HTMLDocumentEvents2_Event).onkeypress, AddressOf Document_onkeypress
        Catch ex As Exception
        End Try


    End Sub


    ''' <summary>
    ''' Focus here is the shadowing method, so focusing the browser control moves focus into the
    ''' editing area.
    ''' </summary>
    Private Sub browser_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Browser.GotFocus
        Me.Focus()
    End Sub


    ''' <summary>
    ''' Entry point for calls from page script. Mode T raises ToolbarAction and mode C raises
    ''' CustomAction before sKey is dispatched. The reply is "1" when a .NET handler took or
    ''' cancelled the action and "" otherwise; an exception stores its message in ErrorMessage and
    ''' returns Nothing.
    ''' </summary>
    Public Function ClientInterface(ByVal mode As String, ByVal sKey As String, ByVal param1 As String, ByVal param2 As String, ByVal param3 As String, ByVal param4 As String, ByVal param5 As String) As String
        Dim sCmd As String = ""
        Try
            If mode = "T" Then
                RaiseEvent ToolbarAction(Me, sKey)
            ElseIf mode = "C" Then
                ' Custom actions whose key contains pinedit.html, in any letter case, are not
                ' raised.
                If Not sKey.ToLower.IndexOf("pinedit.html") > -1 Then
                    RaiseEvent CustomAction(Me, sKey)
                End If
            End If

            ' INIT sets script globals: the XML toolbar slot is cleared, licensing is applied when
            ' not in evaluation, XML is supplied only in XML toolbar mode, and the URL dialog
            ' button flag and spell mode are set.
            If sKey = "INIT" Then

                ' Reset XML string
                ExecuteScript("try{__editToolbarXMLString ='';} catch(Error) {}")
                If Not m_bIsEvaluation Then
                    ' Set Licensce
                    ExecuteScript("try{__editSev();} catch(Error) {}")
                End If
                ' Load given toolbar XML string
                If ModeToolbar = enToolbarConfiguration.XML And Not m_sToolbarXML = "" Then
                    ' m_sToolbarXML is already escaped for a double-quoted literal, which is why
                    ' it goes between doubled quotes here.
                    ExecuteScript("try{__editToolbarXMLString =""" & m_sToolbarXML & """;} catch(Error) {}")
                Else
                    ExecuteScript("try{__editToolbarXMLString ='';} catch(Error) {}")
                End If

                ExecuteScript("try{globalDialogUrlButton = false;} catch(Error) {}")

                ' Default spell check method is direct check (not by type)
                ExecuteScript("try{globalSpellMode = 1;} catch(Error) {}")

            End If

            ' LOADED runs EditorLoaded first, so m_isLoaded is True and the cached text is in
            ' place, then pushes the settings that are not query parameters: optimizer, XHTML
            ' type, default font, background colour and formatting flags.
            If sKey = "LOADED" Then
                EditorLoaded()

                If Me.Optimizer Then
                    ExecuteScript("try {globalOptimizer = true;} catch(Error) {}")
                End If

                If m_enXHTMLType <> enXHTMLType.XHTML_10_STRICT Then
                    ExecuteScript("try {globalXHtmlType = " & m_enXHTMLType & ";} catch(Error) {}")
                End If

                If (Not m_sDefaultFont = "") Or (Not m_sDefaultFontSize = "") Then
                    ExecuteScript("try {editSetDefaultFont('" & ScriptString(m_sDefaultFont) & "','" & ScriptString(m_sDefaultFontSize) & "')} catch(Error) {}")
                End If

                If Not Me.DocumentBackgroundColor = "" Then
                    ExecuteScript("try{editGetDocument().body.style.backgroundColor = '" & ScriptString(Me.DocumentBackgroundColor) & "';} catch(Error) {}")
                End If

                ' globalUseStyleFormatting is the inverse of UseFontTagFormatting.
                ExecuteScript("try{globalUseStyleFormatting = " & IIf(UseFontTagFormatting, "false", "true") & ";} catch(Error) {}")
                ExecuteScript("try{globalUseOnlyStyleFormatting = " & IIf(UseOnlyStyleFormatting, "true", "false") & ";} catch(Error) {}")

                If ConvertChar Then
                    ExecuteScript("try{globalConvertChar = " & IIf(ConvertChar, "true", "false") & ";} catch(Error) {}")
                End If

            ElseIf sKey = "PREVIEW" Then
                EditPreview()
            ElseIf sKey = "SPELL" Then
                Spell()
            ElseIf sKey = "PRINTSETUP" Then
                PrintSetup()
            ElseIf sKey = "MOUSEDOWN" Then
                Dim e As MouseEventArgs
                ' param1 "1" means the left button, anything else the right; param2 and param3 are
                ' converted to the x and y coordinates.
                If param1 = "1" Then
                    e = New MouseEventArgs(System.Windows.Forms.MouseButtons.Left, 1, param2, param3, 0)
                Else
                    e = New MouseEventArgs(System.Windows.Forms.MouseButtons.Right, 1, param2, param3, 0)
                End If
                Me.OnMouseDown(e)
            ElseIf sKey = "MOUSEUP" Then
                Dim e As MouseEventArgs
                If param1 = "1" Then
                    e = New MouseEventArgs(System.Windows.Forms.MouseButtons.Left, 1, param2, param3, 0)
                Else
                    e = New MouseEventArgs(System.Windows.Forms.MouseButtons.Right, 1, param2, param3, 0)
                End If
                Me.OnMouseUp(e)
            ElseIf sKey = "DBLCLICK" Then
                Dim e As MouseEventArgs
                e = New MouseEventArgs(System.Windows.Forms.MouseButtons.Left, 2, 0, 0, 0)
                Me.OnMouseDoubleClick(e)
            ElseIf sKey = "ONCONTEXT" Then
                ' Replies "1" only when a ContextMenuStrip was shown at the point param1, param2.
                If Me.ContextMenuStrip IsNot Nothing Then
                    Me.ContextMenuStrip.Show(Me, param1, param2)
                    Return "1"
                End If
            ElseIf sKey = "KEYDOWN" Then
                ' Tab (code 9) moves focus to the next control of the parent form when TabStop is
                ' on.
                If Me.TabStop = True And param1 = "9" Then
                    Me.ParentForm.SelectNextControl(Me, True, True, True, True)
                    Return "1"
                Else
                    ' Modifiers arrive as non-empty strings and are added as Keys flags, e.g.
                    ' param1 "65" with param3 set gives 65 + Keys.Control (131072), which is
                    ' Ctrl+A. A handler setting SuppressKeyPress makes the reply "1".
                    Dim keyCode As Integer
                    keyCode = CType(param1, Integer)
                    If Not param2 = "" Then keyCode += Keys.Shift
                    If Not param3 = "" Then keyCode += Keys.Control
                    If Not param4 = "" Then keyCode += Keys.Alt
                    Dim e As KeyEventArgs = New KeyEventArgs(CType(keyCode, System.Windows.Forms.Keys))
                    Me.OnKeyDown(e)
                    If e.SuppressKeyPress Then
                        Return "1"
                    End If
                End If
            ElseIf sKey = "KEYUP" Then
                Dim keyCode As Integer
                keyCode = CType(param1, Integer)
                If Not param2 = "" Then keyCode += Keys.Shift
                If Not param3 = "" Then keyCode += Keys.Control
                If Not param4 = "" Then keyCode += Keys.Alt
                Dim e As KeyEventArgs = New KeyEventArgs(CType(keyCode, System.Windows.Forms.Keys))
                Me.OnKeyUp(e)
                If e.SuppressKeyPress Then
                    Return "1"
                End If
            ElseIf sKey = "TOOLBARUPDATE" Then
                ' Status updates are decoded only for an External toolbar.
                If ModeToolbar <> enToolbarConfiguration.External Then Return ""

                Dim status As New ToolbarStatus
                Dim args As String()
                ' param1 must hold at least 20 colon-separated fields, since StrikeThrough reads
                ' field 19; fewer fields throw and end in the outer Catch. Boolean fields are
                ' converted from their strings, so "1" or "true" give True.
                args = Strings.Split(param1, ":")
                status.Bold = args(0)
                status.Italic = args(1)
                status.Underline = args(2)
                status.StrikeThrough = args(19)
                status.SuperScript = args(3)
                status.SubScript = args(4)
                status.JustifyLeft = args(5)
                status.JustifyCenter = args(6)
                status.JustifyRight = args(7)
                status.JustifyFull = args(8)
                status.OrderedList = args(9)
                status.UnOrderedList = args(10)

                status.Style = args(11)
                status.Format = args(12)
                status.Font = args(13)
                status.FontSize = args(14)
                status.Color = args(15)
                status.BackColor = args(16)
                ' Row, Column and Cell all come from field 17 and are True only when it is "1";
                ' TableProperty comes from field 18.
                status.Row = args(17) = "1"
                status.Column = args(17) = "1"
                status.Cell = args(17) = "1"
                status.TableProperty = args(18) = "1"

                RaiseEvent ToolbarUpdate(Me, status)
                Return "1"

            ElseIf sKey = "LISTSTYLES" Then
                RaiseEvent ListStyles(Me, param1, param2, param3, param4, param5)
            ElseIf sKey = "SPELLADD" Then
                sCmd = Me.Browser.Document.GetElementById("__editData").GetAttribute("value")
                SpellAdd(sCmd)
            ElseIf sKey = "SPELLIGNORE" Then
                sCmd = Me.Browser.Document.GetElementById("__editData").GetAttribute("value")
                SpellIgnore(sCmd)
            ElseIf sKey = "SPELLOFF" Then
                SpellOff()
            ElseIf sKey = "PASTE" Then
                RaiseEvent Paste(Me)
            ElseIf sKey = "GOTFOCUS" Then
                Me.InvokeGotFocus(Me, EventArgs.Empty)

            ElseIf sKey = "CHANGED" Then
                RaiseEvent Changed(Me)
            ElseIf sKey = "LOSTFOCUS" Then
                Dim textRange As mshtml.IHTMLTxtRange

                ' Before focus leaves, the current selection and its bookmark are saved so an
                ' image drop can restore the position in Browser_Navigating; failures such as a
                ' missing document are ignored.
                Try
                    textRange = Me.Document.selection.createRange()
                    m_sBookmark = textRange.getBookmark()
                    objSaveRange = Me.Document.selection.createRange() 'get a text range of the current selection

                Catch ex As Exception


                End Try

                ' Validating runs first; if a handler cancels, focus is pulled back into the
                ' editor instead of raising LostFocus.
                Dim eve As New CancelEventArgs
                eve.Cancel = False
                Me.OnValidating(eve)
                If Not eve.Cancel Then
                    Me.InvokeLostFocus(Me, EventArgs.Empty)
                Else
                    Me.Focus()
                End If

            ElseIf sKey = "PASTE" Then
                RaiseEvent Paste(Me)
            ElseIf sKey = "DROP" Then

                ' Dropped content from the page arrives as HTML in param1 and is offered to
                ' DragDrop handlers; setting Effect to None makes the reply "1".
                Dim d As New DataObject
                d.SetData(DataFormats.Html, True, param1)
                Dim e As DragEventArgs
                e = New DragEventArgs(d, 0, 0, 0, DragDropEffects.All, DragDropEffects.Copy)
                Me.OnDragDrop(e)
                If e.Effect = DragDropEffects.None Then
                    Return "1"
                End If

            ElseIf sKey = "CREATETABLE" Then
                ' param1 and param2 are converted to the row and column counts; a handler that
                ' sets Cancel makes the reply "1".
                Dim canceled As Boolean = False
                RaiseEvent CreateTable(Me, param1, param2, canceled)
                If canceled Then
                    Return "1"
                End If

            ElseIf sKey = "OPTIMIZE" Then
                Dim canceled As Boolean = False
                RaiseEvent RequireOptimization(Me, canceled)
                If canceled Then
                    Return "1"
                End If
            ElseIf sKey = "TOOLBAR_READY" Then
                RaiseEvent ToolbarReady(Me)
            End If

            ' Reached by every key that has no reply of its own.
            Return ""
        Catch ex As Exception
            m_sErrorMessage = ex.Message
        End Try

    End Function

    ''' <summary>
    ''' The key is a hex string. Each hex pair becomes a decimal number appended to szZwi2, padded
    ''' to two digits below 10; szZwi2 is then cut into three-digit groups, each XORed with 255 and
    ''' turned into a character (e.g. group 200 gives 200 Xor 255 = 55, the character 7). The result
    ''' must carry a fixed marker at characters 9 to 12 and start with a two-digit number not below
    ''' m_iEditVersionIntern.
    ''' </summary>
    Private Function checkLicense() As Boolean
        Dim lLicenseCheck As Integer
        Dim bytLic As Long

        Dim szZwi As String = ""
        Dim szZwi2 As String = ""
        Dim szZwi3 As String = ""

        Try
            ' Empty keys fail at once; odd lengths, non-hex pairs and too-short results throw and
            ' also give False.
            If m_sLicenseKey = "" Then
                Return False
            End If
            For lLicenseCheck = 0 To m_sLicenseKey.Length - 1 Step 2
                bytLic = CLng("&H" + m_sLicenseKey.Substring(lLicenseCheck, 2))
                If bytLic < 10 Then
                    szZwi2 = szZwi2 + "0" + CStr(bytLic)
                Else
                    szZwi2 = szZwi2 + CStr(bytLic)
                End If
            Next

            For lLicenseCheck = 0 To szZwi2.Length - 1 Step 3
                bytLic = CLng(szZwi2.Substring(lLicenseCheck, 3))
                szZwi = szZwi + Chr(bytLic Xor 255)
            Next

            szZwi3 = szZwi.Substring(8, 4)
            If Not szZwi3 = "0309" Then
                Return False

            End If

            If CInt(szZwi.Substring(0, 2)) < m_iEditVersionIntern Then
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Same decoding as checkLicense applied to the spell key, with its own marker and
    ''' m_iSpellVersionIntern.
    ''' </summary>
    Private Function checkSpellLicense() As Boolean
        Dim lLicenseCheck As Integer
        Dim bytLic As Long

        Dim szZwi As String = ""
        Dim szZwi2 As String = ""
        Dim szZwi3 As String = ""

        Try
            If m_sSpellLicenseKey.Length = 0 Then
                Return False
            End If
            For lLicenseCheck = 0 To m_sSpellLicenseKey.Length - 1 Step 2
                bytLic = CLng("&H" + m_sSpellLicenseKey.Substring(lLicenseCheck, 2))
                If bytLic < 10 Then
                    szZwi2 = szZwi2 + "0" + CStr(bytLic)
                Else
                    szZwi2 = szZwi2 + CStr(bytLic)
                End If
            Next

            For lLicenseCheck = 0 To szZwi2.Length - 1 Step 3
                bytLic = CLng(szZwi2.Substring(lLicenseCheck, 3))
                szZwi = szZwi + Chr(bytLic Xor 255)
            Next

            szZwi3 = szZwi.Substring(8, 4)
            If Not szZwi3 = "0705" Then
                Return False

            End If

            If CInt(szZwi.Substring(0, 2)) < m_iSpellVersionIntern Then
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' On every 15th tick the timer stops and the license is checked again; without a valid key the
    ''' evaluation notice is shown modally and the timer restarts, so the notice repeats. Nothing
    ''' happens in design mode.
    ''' </summary>
    Private Sub Timer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer.Tick
        If Not Me.DesignMode Then
            m_iTimerCount = m_iTimerCount + 1

            If m_iTimerCount >= 15 Then
                m_iTimerCount = 0
                Timer.Enabled = False

                If checkLicense() = False Then
                    MsgBox("Thank you for using pinEdit evaluation !", MsgBoxStyle.ApplicationModal + MsgBoxStyle.Information, "pinEdit Evaluation")
                    Timer.Enabled = True
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Evaluates any script expression and returns its value as a string through __editData, or ""
    ''' when it has no value or an error occurs.
    ''' </summary>
    Private Function readParameter(ByVal param As String) As String
        Try
            ExecuteScript("try {document.getElementById('__editData').value = " & param & ";} catch(error) {}")
            Dim o As Object = Browser.Document.GetElementById("__editData").GetAttribute("value")
            If o Is Nothing Then
                Return ""
            Else
                Return o
            End If
        Catch ex As Exception
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' In the designer the browsers are moved out of view and the version label is shown; at run
    ''' time the browser fills the control. A loaded page is also told the new width.
    ''' </summary>
    Private Sub pinEditWinFormControl_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        If Me.DesignMode Then
            Browser.Left = -2000
            BrowserPreview.Left = -2000
            lblMessage.Visible = True
            lblMessage.Text = m_sDisplayVersion
            Me.Enabled = False
        Else
            Browser.Left = 0
            Browser.Top = 0
            Browser.Width = Me.Width
            Browser.Height = Me.Height
        End If

        If m_isLoaded Then
            Try
                ExecuteScript("try{SetControlWidth(" & Me.Width & ");} catch(Error) {}")
            Catch ex As Exception

            End Try
        End If

    End Sub
    ''' <summary>
    ''' One-shot: the timer disables itself before opening the print preview of the file
    ''' BrowserPreview has just loaded.
    ''' </summary>
    Private Sub TimerPreviewDelay_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerPreviewDelay.Tick
        TimerPreviewDelay.Enabled = False

        BrowserPreview.ShowPrintPreviewDialog()

    End Sub

    Private Sub Document_onlostfocus()

    End Sub

    Private Sub Document_ongotfocus()

    End Sub

    ''' <summary>
    ''' Cancels Alt plus key code 92 in the editing area and lets every other key through.
    ''' </summary>
    Private Function Document_onkeypress(ByVal pEvtObj As mshtml.IHTMLEventObj) As Boolean
        If pEvtObj.altKey And pEvtObj.keyCode = 92 Then
            pEvtObj.cancelBubble = True
            pEvtObj.returnValue = False
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Only completed loads of prv.html start the preview timer, and not in read-only mode.
    ''' </summary>
    Private Sub BrowserPreview_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles BrowserPreview.DocumentCompleted
        If [ReadOnly] = False Then
            If e.Url.ToString.IndexOf("prv.html") >= 0 Then
                TimerPreviewDelay.Enabled = True
            End If
        End If
    End Sub

    Private Sub TimerReadOnlyEventDelay_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerReadOnlyEventDelay.Tick
        TimerReadOnlyEventDelay.Enabled = False
        Try

        Catch
        End Try

    End Sub

    Private Shared Function ScriptString(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder(value.Length)
        For Each c As Char In value
            Select Case c
                Case "\"c
                    sb.Append("\\")
                Case "'"c
                    sb.Append("\'")
                Case """"c
                    sb.Append("\""")
                Case ControlChars.Lf
                    sb.Append("\n")
                Case ControlChars.Cr
                    sb.Append("\r")
                Case ChrW(&H2028), ChrW(&H2029)
                    sb.Append("\u" & AscW(c).ToString("X4"))
                Case Else
                    If AscW(c) < 32 Then
                        sb.Append("\x" & AscW(c).ToString("X2"))
                    Else
                        sb.Append(c)
                    End If
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Runs script in the outer editor page's window as JScript; returns False only when a .NET
    ''' exception occurs, so errors caught by a script try block still return True.
    ''' </summary>
    Private Function ExecuteScript(ByVal script As String) As Boolean
        Try
            CType(Browser.Document.DomDocument, mshtml.HTMLDocument).parentWindow.execScript(script, "JScript")
        Catch e As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Writes only in DebugMode, appending to a fixed file path; any write error is ignored.
    ''' </summary>
    Private Sub log(ByVal message As String)
        If Me.DebugMode Then
            Try
                Dim sw As New StreamWriter("c:\temp\pinedit.log", True)
                sw.WriteLine(message)
                sw.Close()
            Catch ex As Exception

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Only logs; readiness is signalled by the page's LOADED call, not by this event.
    ''' </summary>
    Private Sub Browser_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles Browser.DocumentCompleted
        Try
            log("Init13: Document Complete: " & e.Url.AbsolutePath)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Fires once after Load to make the first InitEditor call.
    ''' </summary>
    Private Sub TimerInit_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerInit.Tick
        TimerInit.Enabled = False
        InitEditor()

    End Sub

    ''' <summary>
    ''' Records the form hosting the control so its Paint event can drive InitEditor; when no form
    ''' is reachable yet, the topmost ancestor is watched instead and ControlContainer_ParentChanged
    ''' picks up the form once that ancestor is placed on one.
    ''' </summary>
    Private Sub pinEditWinFormControl_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.ParentChanged
        log("Parent_Changed")

        Try
            log("Set ParentForm")
            If Me.ParentForm IsNot Nothing Then
                ControlParentForm = Me.ParentForm
            Else
                ' Climbs Parent links to the topmost control; a Nothing Parent at the start throws
                ' and is logged.
                Dim c As Control = Me.Parent
                Do
                    If c.Parent Is Nothing Then
                        Exit Do
                    Else
                        c = c.Parent
                    End If
                Loop
                ControlContainer = c
            End If
            If ControlParentForm Is Nothing And ControlContainer Is Nothing Then
                If Me.DebugMode Then
                    MsgBox("pinEdit loading problem: Please call pinEdit 'Initialize' method at the end of form load !")
                End If
            End If

        Catch ex As Exception
            log("Error in ParentChanged: " & ex.Message)
        End Try

    End Sub

    Private Sub ControlParentForm_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles ControlParentForm.Activated
    End Sub

    Private Sub ControlParentForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles ControlParentForm.Load
    End Sub

    ''' <summary>
    ''' Fires when the watched ancestor is re-parented, which is when the form usually becomes
    ''' reachable.
    ''' </summary>
    Private Sub ControlContainer_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ControlContainer.ParentChanged
        log("Container ParentChanged")
        If Me.ParentForm IsNot Nothing Then
            ControlParentForm = Me.ParentForm
        End If

    End Sub

    ''' <summary>
    ''' Painting of the control or its form retries InitEditor; after a successful navigation the
    ''' m_bEditorFound guard makes these calls return at once.
    ''' </summary>
    Private Sub pinEditWinFormControl_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        log("Paint")
        InitEditor()
    End Sub

    Private Sub ControlParentForm_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles ControlParentForm.Paint
        log("ParentForm_paint")
        InitEditor()
    End Sub

    ''' <summary>
    ''' Reads the browser's drop setting and writes both it and the base control's, so drops can
    ''' reach the editing area.
    ''' </summary>
    Public Overrides Property AllowDrop() As Boolean
        Get
            Return Browser.AllowWebBrowserDrop
        End Get
        Set(ByVal value As Boolean)
            MyBase.AllowDrop = value
            Browser.AllowWebBrowserDrop = value

        End Set
    End Property


    ''' <summary>
    ''' Intercepts navigation in the editor browser. Navigation to a .jpg, .jpeg, .gif or .png file
    ''' is cancelled: the saved selection is restored, DragDrop handlers get the file path as text,
    ''' and unless a handler sets Effect to None the image is inserted through EditAddImage.
    ''' </summary>
    Private Sub Browser_Navigating(ByVal sender As System.Object, ByVal e As System.Windows.Forms.WebBrowserNavigatingEventArgs) Handles Browser.Navigating
        Try
            If e.Url.LocalPath.ToLower.EndsWith(".jpg") Or
                e.Url.LocalPath.ToLower.EndsWith(".jpeg") Or
                e.Url.LocalPath.ToLower.EndsWith(".gif") Or
                e.Url.LocalPath.ToLower.EndsWith(".png") Then
                e.Cancel = True

                If objSaveRange IsNot Nothing Then objSaveRange.select()
                Dim d As New DataObject
                d.SetData(DataFormats.Text, True, e.Url.LocalPath)
                Dim es As DragEventArgs
                es = New DragEventArgs(d, 0, 0, 0, DragDropEffects.All, DragDropEffects.Copy)
                Me.OnDragDrop(es)

                If Not es.Effect = DragDropEffects.None Then
                    Me.EditAddImage(e.Url.LocalPath)
                End If


            Else
                ' Paths containing ?rnd= are let through untouched.
                If e.Url.LocalPath.ToLower.IndexOf("?rnd=") >= 0 Then
                    Return
                End If

                ' Any other navigation is cancelled unless the path or URL matches the editor
                ' folder, one of the editor's own pages or about:blank, so links followed inside
                ' the document do not replace the editor.
                If e.Url.LocalPath.ToLower.IndexOf("\editor\") < 0 And
                    e.Url.LocalPath.ToLower.IndexOf("color.html") < 0 And
                    e.Url.LocalPath.ToLower.IndexOf("dummy.html") < 0 And
                    e.Url.LocalPath.ToLower.IndexOf("pinmenu.html") < 0 And
                    e.Url.LocalPath.ToLower.IndexOf("pinedit.html") < 0 And
                    e.Url.LocalPath.ToLower.IndexOf("pintoolbar.html") < 0 And
                    e.Url.AbsoluteUri.ToLower.IndexOf("about:blank") < 0 Then

                    e.Cancel = True

                End If
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Plain value object that ClientInterface fills from the TOOLBARUPDATE payload and passes to
    ''' ToolbarUpdate handlers; all flags start False and all strings empty.
    ''' </summary>
    Public Class ToolbarStatus
        Dim bBold As Boolean = False
        Dim bItalic As Boolean = False
        Dim bUnderline As Boolean = False
        Dim bStrikeThrough As Boolean = False
        Dim bSuperScript As Boolean = False
        Dim bSubScript As Boolean = False
        Dim bJustifyLeft As Boolean = False
        Dim bJustifyCenter As Boolean = False
        Dim bJustifyRight As Boolean = False
        Dim bJustifyFull As Boolean = False
        Dim bOrderedList As Boolean = False
        Dim bUnOrderedList As Boolean = False
        Dim bRow As Boolean = False
        Dim bColumn As Boolean = False
        Dim bCell As Boolean = False
        Dim bTableProperty As Boolean = False
        Dim sStyle As String = ""
        Dim sFormat As String = ""
        Dim sFont As String = ""
        Dim sFontSize As String = ""
        Dim sColor As String = ""
        Dim sBackColor As String = ""
        Public Property Bold() As Boolean
            Get
                Return bBold
            End Get
            Set(ByVal Value As Boolean)
                bBold = Value

            End Set
        End Property
        Public Property Italic() As Boolean
            Get
                Return bItalic
            End Get
            Set(ByVal Value As Boolean)
                bItalic = Value

            End Set
        End Property
        Public Property Underline() As Boolean
            Get
                Return bUnderline
            End Get
            Set(ByVal Value As Boolean)
                bUnderline = Value

            End Set
        End Property
        Public Property [StrikeThrough]() As Boolean
            Get
                Return bStrikeThrough
            End Get
            Set(ByVal Value As Boolean)
                bStrikeThrough = Value
            End Set
        End Property
        Public Property [SuperScript]() As Boolean
            Get
                Return bSuperScript
            End Get
            Set(ByVal Value As Boolean)
                bSuperScript = Value

            End Set
        End Property
        Public Property [SubScript]() As Boolean
            Get
                Return bSubScript
            End Get
            Set(ByVal Value As Boolean)
                bSubScript = Value

            End Set
        End Property
        Public Property [JustifyLeft]() As Boolean
            Get
                Return bJustifyLeft
            End Get
            Set(ByVal Value As Boolean)
                bJustifyLeft = Value

            End Set
        End Property
        Public Property [JustifyCenter]() As Boolean
            Get
                Return bJustifyCenter
            End Get
            Set(ByVal Value As Boolean)
                bJustifyCenter = Value

            End Set
        End Property
        Public Property [JustifyRight]() As Boolean
            Get
                Return bJustifyRight
            End Get
            Set(ByVal Value As Boolean)
                bJustifyRight = Value

            End Set
        End Property
        Public Property [JustifyFull]() As Boolean
            Get
                Return bJustifyFull
            End Get
            Set(ByVal Value As Boolean)
                bJustifyFull = Value

            End Set
        End Property
        Public Property [OrderedList]() As Boolean
            Get
                Return bOrderedList
            End Get
            Set(ByVal Value As Boolean)
                bOrderedList = Value
            End Set
        End Property
        Public Property [UnOrderedList]() As Boolean
            Get
                Return bUnOrderedList
            End Get
            Set(ByVal Value As Boolean)
                bUnOrderedList = Value

            End Set
        End Property
        Public Property [Row]() As Boolean
            Get
                Return bRow
            End Get
            Set(ByVal Value As Boolean)
                bRow = Value

            End Set
        End Property
        Public Property [Column]() As Boolean
            Get
                Return bColumn
            End Get
            Set(ByVal Value As Boolean)
                bColumn = Value

            End Set
        End Property
        Public Property [Cell]() As Boolean
            Get
                Return bCell
            End Get
            Set(ByVal Value As Boolean)
                bCell = Value

            End Set
        End Property
        Public Property [TableProperty]() As Boolean
            Get
                Return bTableProperty
            End Get
            Set(ByVal Value As Boolean)
                bTableProperty = Value
            End Set
        End Property
        Public Property [Style]() As String
            Get
                Return sStyle
            End Get
            Set(ByVal Value As String)
                sStyle = Value

            End Set
        End Property
        Public Property [Format]() As String
            Get
                Return sFormat
            End Get
            Set(ByVal Value As String)
                sFormat = Value
            End Set
        End Property
        Public Property [Font]() As String
            Get
                Return sFont
            End Get
            Set(ByVal Value As String)
                sFont = Value

            End Set
        End Property
        Public Property [FontSize]() As String
            Get
                Return sFontSize
            End Get
            Set(ByVal Value As String)
                sFontSize = Value

            End Set
        End Property
        Public Property [Color]() As String
            Get
                Return sColor
            End Get
            Set(ByVal Value As String)
                sColor = Value

            End Set
        End Property
        Public Property [BackColor]() As String
            Get
                Return sBackColor
            End Get
            Set(ByVal Value As String)
                sBackColor = Value

            End Set
        End Property


    End Class

    ''' <summary>
    ''' Only px changes the query string, as fst=px; pt adds nothing.
    ''' </summary>
    Public Enum enFontSizeType As Integer
        px = 0
        pt = 1
    End Enum

    ''' <summary>
    ''' Chosen through FormatMode, which maps Classic to font-tag formatting and Advanced to
    ''' style-only formatting.
    ''' </summary>
    Public Enum enFormatMode As Integer
        Classic = 0
        Advanced = 1
    End Enum

    ''' <summary>
    ''' All is sent to the page as 2 and Body as 1, both in hm and in editSetHtmlMode.
    ''' </summary>
    Public Enum enHtmlMode As Integer
        All = 0
        Body = 1
    End Enum

    ''' <summary>
    ''' Mapped to rm=br, rm=p or rm=wp by BuildParameters.
    ''' </summary>
    Public Enum enReturnMode As Integer
        BR = 0
        P = 1
        WP = 2
    End Enum

    ''' <summary>
    ''' Non-pixel units are sent by number as ruu, e.g. Inches gives ruu=2.
    ''' </summary>
    Public Enum enRulerUnit As Integer
        Pixel = 0
        mm = 1
        Inches = 2
    End Enum

    ''' <summary>
    ''' Sent by number as the style parameter, e.g. Style3 gives style=3.
    ''' </summary>
    Public Enum enStyle As Integer
        Style1 = 1
        Style2 = 2
        Style3 = 3
        Style4 = 4
        Style5 = 5
    End Enum

    ''' <summary>
    ''' Picks which editGet… function EditGetText calls; the values are only compared, so the gap
    ''' before XHtmlBody = 6 has no effect in this class.
    ''' </summary>
    Public Enum enTextMode As Integer
        HTML = 0
        Text = 1
        XHTML = 2
        HTMLBody = 3
        XHtmlBody = 6
    End Enum

    ''' <summary>
    ''' External adds si=1 and enables TOOLBARUPDATE events, XML sends the stored XML on INIT, and
    ''' Internal sends ConfigToolbar as tb.
    ''' </summary>
    Public Enum enToolbarConfiguration As Integer
        Internal = 0
        External = 2
        XML = 3
    End Enum

    ''' <summary>
    ''' HTMLEditor gives um=0 and repeats dv in the query string; WordProcessor gives um=1.
    ''' </summary>
    Public Enum enUserMode As Integer
        HTMLEditor = 0
        WordProcessor = 1
    End Enum

    ''' <summary>
    ''' Any value other than XHTML_10_STRICT is pushed by number as globalXHtmlType on LOADED.
    ''' </summary>
    Public Enum enXHTMLType As Integer
        XHTML_10_TRANS = 0
        XHTML_10_STRICT = 1
        XHTML_11 = 2
    End Enum

End Class
