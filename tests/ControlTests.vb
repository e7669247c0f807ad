<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The page's callbacks, as the editor page sends them through window.external.
Public Class CallbackTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so each test gets a fresh editor
    ''' and an empty Seen list. WithEvents lets the Handles clauses on OnCreateTable and
    ''' OnRequireOptimization attach to this editor.
    ''' </summary>
    Private WithEvents Editor As New pinEditWinFormControl
    ''' <summary>
    ''' Records each raised event as text in the order it fires, so assertions check both which
    ''' events ran and their sequence.
    ''' </summary>
    Private ReadOnly Seen As New List(Of String)

    ''' <summary>
    ''' Sends a page callback with an empty first argument and an empty last argument. The tests
    ''' expect "" back when the host lets the action go on, and "1" when the host cancels or takes
    ''' it over.
    ''' </summary>
    Private Function Callback(ByVal key As String, Optional ByVal p1 As String = "", Optional ByVal p2 As String = "", Optional ByVal p3 As String = "", Optional ByVal p4 As String = "") As String
        Return Editor.ClientInterface("", key, p1, p2, p3, p4, "")
    End Function

    ''' <summary>
    ''' xUnit calls Dispose after each test, which releases that test's editor.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Editor.Dispose()
    End Sub

    <Fact>
    Public Sub LoadedMakesTheControlReady()
        AddHandler Editor.Ready, Sub(s) Seen.Add("Ready")
        Assert.Equal("", Callback("INIT"))
        Assert.False(Editor.ReadyState)
        Assert.Equal("", Callback("LOADED"))
        Assert.True(Editor.ReadyState)
        Assert.Equal({"Ready"}, Seen)
    End Sub

    <Fact>
    Public Sub ToolbarAndCustomActionsReachTheHostButNotThePagesOwnLinks()
        AddHandler Editor.ToolbarAction, Sub(s, key) Seen.Add("T " & key)
        AddHandler Editor.CustomAction, Sub(s, key) Seen.Add("C " & key)
        Editor.ClientInterface("T", "BOLD", "", "", "", "", "")
        Editor.ClientInterface("C", "MYACTION", "", "", "", "", "")
        Editor.ClientInterface("C", "file:///app/editor/pinEdit.html#", "", "", "", "", "")
        Assert.Equal({"T BOLD", "C MYACTION"}, Seen)
    End Sub

    <Fact>
    Public Sub PageNoticesRaiseTheirEvents()
        AddHandler Editor.Changed, Sub(s) Seen.Add("Changed")
        AddHandler Editor.Paste, Sub(s) Seen.Add("Paste")
        AddHandler Editor.ToolbarReady, Sub(s) Seen.Add("ToolbarReady")
        AddHandler Editor.ListStyles, Sub(s, name, html, type, useImage, tag) Seen.Add(String.Join(",", name, html, type, useImage, tag))
        Callback("CHANGED")
        Callback("PASTE")
        Callback("TOOLBAR_READY")
        ' ClientInterface is called directly because LISTSTYLES needs five values. The last
        ' argument carries "h1" as the tag, and Callback would always pass "" there.
        Editor.ClientInterface("", "LISTSTYLES", "Title", "<h1>", "block", "0", "h1")
        Assert.Equal({"Changed", "Paste", "ToolbarReady", "Title,<h1>,block,0,h1"}, Seen)
    End Sub

    <Fact>
    Public Sub ToolbarUpdateReportsTheStatusToAnExternalToolbarOnly()
        Dim status As pinEditWinFormControl.ToolbarStatus = Nothing
        AddHandler Editor.ToolbarUpdate, Sub(s, st) status = st
        ' Twenty colon-separated fields. Fields 12 to 17 (note, h1, Arial, 12pt, red, blue) come
        ' out in order as Style, Format, Font, FontSize, Color and BackColor. The assertions below
        ' fix how the 0/1 flags map to the Boolean properties.
        Dim fields As String = "1:0:1:0:1:1:0:0:0:1:0:note:h1:Arial:12pt:red:blue:1:0:1"
        Assert.Equal("", Callback("TOOLBARUPDATE", fields))
        Assert.Null(status)

        Editor.ModeToolbar = pinEditWinFormControl.enToolbarConfiguration.External
        Assert.Equal("1", Callback("TOOLBARUPDATE", fields))
        Assert.Equal({True, False, True, True, False, True},
                     {status.Bold, status.Italic, status.Underline, status.StrikeThrough, status.SuperScript, status.SubScript})
        Assert.Equal({True, False, False, False, True, False},
                     {status.JustifyLeft, status.JustifyCenter, status.JustifyRight, status.JustifyFull, status.OrderedList, status.UnOrderedList})
        Assert.Equal({"note", "h1", "Arial", "12pt", "red", "blue"},
                     {status.Style, status.Format, status.Font, status.FontSize, status.Color, status.BackColor})
        Assert.Equal({True, True, True, False}, {status.Row, status.Column, status.Cell, status.TableProperty})
    End Sub

    <Fact>
    Public Sub AFailingCallbackLeavesItsErrorMessage()
        Editor.ModeToolbar = pinEditWinFormControl.enToolbarConfiguration.External
        ' With only two fields, parsing fails. The control then returns Nothing instead of
        ' throwing and keeps the failure text in ErrorMessage.
        Assert.Null(Callback("TOOLBARUPDATE", "1:0"))
        Assert.NotEqual("", Editor.ErrorMessage)
    End Sub

    ''' <summary>
    ''' Both ByRef handlers copy this into cancel, so a test can switch cancellation on between
    ''' calls.
    ''' </summary>
    Private m_bCancel As Boolean

    ''' <summary>
    ''' Receives CREATETABLE's first two parameters as row and column counts, for example "3","4"
    ''' recorded as "3x4".
    ''' </summary>
    Private Sub OnCreateTable(ByVal sender As Object, ByVal rows As Integer, ByVal columns As Integer, ByRef cancel As Boolean) Handles Editor.CreateTable
        Seen.Add(rows & "x" & columns)
        cancel = m_bCancel
    End Sub

    Private Sub OnRequireOptimization(ByVal sender As Object, ByRef cancel As Boolean) Handles Editor.RequireOptimization
        Seen.Add("Optimize")
        cancel = m_bCancel
    End Sub

    <Fact>
    Public Sub CreateTableAndOptimizationCanBeCancelledByTheHost()
        ' Each handler runs whether or not it cancels, which is why Seen holds four entries. Only
        ' the return value changes, from "" to "1".
        Assert.Equal("", Callback("CREATETABLE", "3", "4"))
        Assert.Equal("", Callback("OPTIMIZE"))
        m_bCancel = True
        Assert.Equal("1", Callback("CREATETABLE", "2", "5"))
        Assert.Equal("1", Callback("OPTIMIZE"))
        Assert.Equal({"3x4", "Optimize", "2x5", "Optimize"}, Seen)
    End Sub

    <Fact>
    Public Sub KeysCarryTheirModifiersAndTheHostMaySuppressThem()
        AddHandler Editor.KeyDown, Sub(s, e)
                                       Seen.Add("Down " & e.KeyData.ToString())
                                       e.SuppressKeyPress = e.Alt
                                   End Sub
        AddHandler Editor.KeyUp, Sub(s, e) Seen.Add("Up " & e.KeyData.ToString())
        Assert.Equal("", Callback("KEYDOWN", "65", "1", "1", ""))
        ' The Alt handler sets SuppressKeyPress, and the control reports that as "1" so the page
        ' drops the key.
        Assert.Equal("1", Callback("KEYDOWN", "66", "", "", "1"))
        Assert.Equal("", Callback("KEYUP", "67", "", "1", ""))
        ' With TabStop off, key code 9 is not used to move focus, so it reaches KeyDown as an
        ' ordinary Tab.
        Editor.TabStop = False
        Callback("KEYDOWN", "9")
        Assert.Equal({"Down A, Shift, Control", "Down B, Alt", "Up C, Control", "Down Tab"}, Seen)
    End Sub

    <Fact>
    Public Sub TabLeavesTheEditorForTheNextControl()
        Using form As New Form, box As New TextBox
            Editor.EditorDirectory = AppDomain.CurrentDomain.BaseDirectory
            ' Adding the editor first puts the TextBox after it in tab order.
            form.Controls.AddRange({Editor, box})
            form.Show()
            ' The editor must hold focus for Tab to move it on to the box.
            Editor.Select()
            Assert.Equal("1", Callback("KEYDOWN", "9"))
            Assert.Same(box, form.ActiveControl)
        End Using
    End Sub

    <Fact>
    Public Sub MouseCallbacksCarryButtonAndPosition()
        AddHandler Editor.MouseDown, Sub(s, e) Seen.Add(String.Format("Down {0} {1},{2}", e.Button, e.X, e.Y))
        AddHandler Editor.MouseUp, Sub(s, e) Seen.Add(String.Format("Up {0} {1},{2}", e.Button, e.X, e.Y))
        AddHandler Editor.MouseDoubleClick, Sub(s, e) Seen.Add("Double " & e.Clicks)
        Callback("MOUSEDOWN", "1", "10", "20")
        Callback("MOUSEUP", "0", "5", "6")
        Callback("DBLCLICK")
        Assert.Equal({"Down Left 10,20", "Up Right 5,6", "Double 2"}, Seen)
    End Sub

    <Fact>
    Public Sub DropHandsTheHtmlToTheHostWhichMayRefuseIt()
        AddHandler Editor.DragDrop, Sub(s, e)
                                        Seen.Add(e.Data.GetData(DataFormats.Html))
                                        If Seen.Count > 1 Then e.Effect = DragDropEffects.None
                                    End Sub
        Assert.Equal("", Callback("DROP", "<b>one</b>"))
        Assert.Equal("1", Callback("DROP", "<b>two</b>"))
        Assert.Equal({"<b>one</b>", "<b>two</b>"}, Seen)
    End Sub

    <Fact>
    Public Sub FocusCallbacksRaiseFocusEventsAndValidation()
        Dim refuse As Boolean = False
        AddHandler Editor.GotFocus, Sub(s, e) Seen.Add("Got")
        AddHandler Editor.LostFocus, Sub(s, e) Seen.Add("Lost")
        AddHandler Editor.Validating, Sub(s, e)
                                          Seen.Add("Validating")
                                          e.Cancel = refuse
                                      End Sub
        Callback("GOTFOCUS")
        Callback("LOSTFOCUS")
        refuse = True
        Callback("LOSTFOCUS")
        Assert.Equal({"Got", "Validating", "Lost", "Validating"}, Seen)
    End Sub

    <Fact>
    Public Sub ContextMenuIsTheHostsWhenItHasOne()
        ' With no host ContextMenuStrip, ONCONTEXT returns "". Once one is set, the host's menu is
        ' shown and "1" is returned.
        Assert.Equal("", Callback("ONCONTEXT", "5", "5"))
        Using menu As New ContextMenuStrip
            menu.Items.Add("Host item")
            Editor.ContextMenuStrip = menu
            Assert.Equal("1", Callback("ONCONTEXT", "5", "5"))
            Assert.True(menu.Visible)
            ' Closes the shown menu before the Using block disposes it.
            menu.Close()
        End Using
    End Sub
End Class

' What a host program sets up before and while the editor runs.
Public Class SetupTests
    Implements IDisposable

    ''' <summary>
    ''' This class handles no events by name, so WithEvents is not needed.
    ''' </summary>
    Private ReadOnly Editor As New pinEditWinFormControl

    Public Sub Dispose() Implements IDisposable.Dispose
        Editor.Dispose()
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("XYZ")>
    <InlineData("C8C8C8C8C8C8C8C8C8C8C8C8")>
    Public Sub InitializeWithoutValidLicenseKeyStartsTheEvaluationReminder(ByVal key As String)
        Editor.EditorDirectory = AppDomain.CurrentDomain.BaseDirectory
        Editor.LicenseKey = key
        Assert.False(Editor.Timer.Enabled)
        Editor.Initialize()
        Assert.True(Editor.Timer.Enabled)
        Editor.Timer.Enabled = False
    End Sub

    <Fact>
    Public Sub FormatModeSwitchesBetweenFontTagsAndStyles()
        Editor.FormatMode = pinEditWinFormControl.enFormatMode.Classic
        Assert.Equal({True, False}, {Editor.UseFontTagFormatting, Editor.UseOnlyStyleFormatting})
        Editor.FormatMode = pinEditWinFormControl.enFormatMode.Advanced
        Assert.Equal({False, True}, {Editor.UseFontTagFormatting, Editor.UseOnlyStyleFormatting})
    End Sub

    <Fact>
    Public Sub EditorDirectoryEndsWithABackslash()
        Editor.EditorDirectory = "C:\Program\pinEdit"
        Assert.Equal("C:\Program\pinEdit\", Editor.EditorDirectory)
        Editor.EditorDirectory = "C:\Program\pinEdit\"
        Assert.Equal("C:\Program\pinEdit\", Editor.EditorDirectory)
        Editor.EditorDirectory = ""
        Assert.Equal("", Editor.EditorDirectory)
    End Sub

    <Fact>
    Public Sub ToolbarXMLPathReadsTheFileAndTheStringSurvivesASaveAndLoad()
        Dim path As String = IO.Path.GetTempFileName()
        ' The file mixes CRLF and LF line breaks. Reading it drops both while keeping the
        ' backslash in the attribute, which gives the single-line string below.
        IO.File.WriteAllText(path, "<toolbar image=""a\b.gif"">" & vbCrLf & "<item/>" & vbLf & "</toolbar>")
        Editor.ModeToolbar = pinEditWinFormControl.enToolbarConfiguration.XML
        Editor.ToolbarXMLPath = path
        ' Deleting the file right away shows the string no longer depends on it.
        IO.File.Delete(path)
        Dim xml As String = "<toolbar image=""a\b.gif""><item/></toolbar>"
        Assert.Equal(xml, Editor.ToolbarXMLString)
        Editor.ToolbarXMLString = Editor.ToolbarXMLString
        Assert.Equal(xml, Editor.ToolbarXMLString)

        ' The path now names a deleted file, and the earlier string is kept rather than cleared.
        Editor.ToolbarXMLPath = path
        Assert.Equal(xml, Editor.ToolbarXMLString)
        ' Outside XML mode the property reads as "".
        Editor.ModeToolbar = pinEditWinFormControl.enToolbarConfiguration.Internal
        Assert.Equal("", Editor.ToolbarXMLString)
    End Sub

    <Fact>
    Public Sub NavigationLeavesOnlyTheEditorsOwnPagesThroughAndHandsADroppedImageToTheHost()
        Dim dropped As New List(Of String)
        AddHandler Editor.DragDrop, Sub(s, e) dropped.Add(e.Data.GetData(DataFormats.Text))
        ' Calls the browser's protected OnNavigating by reflection, which runs the control's
        ' navigation check without loading anything, then reports whether it cancelled.
        Dim cancelled = Function(url As String)
                            Dim e As New WebBrowserNavigatingEventArgs(New Uri(url), "")
                            GetType(WebBrowser).GetMethod("OnNavigating", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Editor.Browser, {e})
                            Return e.Cancel
                        End Function
        Dim page As New Uri(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "editor", "pinEdit.html"))
        ' An outside http page is cancelled and the editor's own page goes through. Any other file
        ' URL is cancelled, and its local path is handed to DragDrop as text.
        Assert.Equal({True, False, True}, {cancelled("http://example.com/page.html"), cancelled(page.AbsoluteUri), cancelled("file:///tmp/dropped.png")})
        Assert.Equal({New Uri("file:///tmp/dropped.png").LocalPath}, dropped)
    End Sub

    <Fact>
    Public Sub ResizeFillsTheControlAtRunTimeAndShowsTheVersionInTheDesigner()
        Editor.Size = New Drawing.Size(300, 200)
        Assert.Equal(New Drawing.Rectangle(0, 0, 300, 200), Editor.Browser.Bounds)
        Editor.Site = New DesignSite
        Editor.Size = New Drawing.Size(320, 240)
        Assert.Equal("pinEdit .Net 7.5", Editor.lblMessage.Text)
        Assert.Equal(-2000, Editor.Browser.Left)
        Assert.False(Editor.Enabled)
    End Sub

    <Fact>
    Public Sub DebugModeIsOffUnlessTheHostSetsIt()
        ' The designer leaves out a property that holds its declared default.
        Assert.False(ComponentModel.TypeDescriptor.GetProperties(Editor)("DebugMode").ShouldSerializeValue(Editor))
    End Sub

    <Fact>
    Public Sub AMissingEditorPageIsReportedOncePerInitializeNotOnEveryPaint()
        Editor.EditorDirectory = IO.Path.Combine(IO.Path.GetTempPath(), "pinEditMissing")
        Using dialogs As New DialogCloser, g As Drawing.Graphics = Editor.CreateGraphics()
            Editor.Initialize()
            For i As Integer = 1 To 2
                ' Runs the control's paint path directly with a real Graphics, without showing it
                ' on a form.
                GetType(Control).GetMethod("OnPaint", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Editor, {New PaintEventArgs(g, Editor.ClientRectangle)})
            Next
            Editor.Initialize()
            Assert.Equal(2, dialogs.Titles.Count)
        End Using
        ' Turns off the reminder timer so it does not fire after the test.
        Editor.Timer.Enabled = False
    End Sub

    <Fact>
    Public Sub SpellTakesADictionaryFolderUntilSpellingIsSwitchedOff()
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "pinEditDictionary")
        IO.Directory.CreateDirectory(folder)
        IO.File.WriteAllText(IO.Path.Combine(folder, "en.aff"), "SET UTF-8" & vbLf)
        ' A .dic file starts with its word count, here one word, "hello"; the .aff beside it only
        ' sets the encoding.
        IO.File.WriteAllText(IO.Path.Combine(folder, "en.dic"), "1" & vbLf & "hello" & vbLf)
        Using dialogs As New DialogCloser
            Editor.DictionaryPath = folder
            Editor.Spell()
            Editor.DictionaryPath = IO.Path.Combine(folder, "missing")
            Editor.Spell()
            Assert.Empty(dialogs.Titles)
            Editor.ClientInterface("", "SPELLOFF", "", "", "", "", "")
            Editor.Spell()
            Assert.Equal({"pinEdit"}, dialogs.Titles)
        End Using
        IO.Directory.Delete(folder, True)
    End Sub

    ' Closes each message box the control shows, keeping its title.
    Private Class DialogCloser
        Implements IDisposable

        Public ReadOnly Titles As New List(Of String)
        ''' <summary>
        ''' A Windows Forms timer ticks on the UI thread, so it keeps ticking while a modal loop
        ''' runs and can reach dialogs the control opens.
        ''' </summary>
        Private WithEvents Ticker As New Timer With {.Interval = 50, .Enabled = True}

        Private Sub Ticker_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Ticker.Tick
            ' Closes at most one modal form per tick; any other is caught on a later tick, 50 ms
            ' on.
            For Each f As Form In Application.OpenForms
                If f.Modal Then
                    Titles.Add(f.Text)
                    f.Close()
                    Exit For
                End If
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Disposing the ticker stops it, so it cannot close forms belonging to a later test.
            Ticker.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' A site with no component, container or services whose DesignMode is true, enough for the
    ''' control to act as if it is in the designer.
    ''' </summary>
    Private Class DesignSite
        Implements ComponentModel.ISite

        Public ReadOnly Property Component As ComponentModel.IComponent Implements ComponentModel.ISite.Component
        Public ReadOnly Property Container As ComponentModel.IContainer Implements ComponentModel.ISite.Container
        Public ReadOnly Property DesignMode As Boolean = True Implements ComponentModel.ISite.DesignMode
        Public Property Name As String Implements ComponentModel.ISite.Name

        ''' <summary>
        ''' Returns Nothing for every service, so nothing the control asks the site for is supplied.
        ''' </summary>
        Public Function GetService(ByVal serviceType As Type) As Object Implements IServiceProvider.GetService
            Return Nothing
        End Function
    End Class
End Class
