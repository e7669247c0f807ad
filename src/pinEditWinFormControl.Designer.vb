Partial Class pinEditWinFormControl
    Inherits System.Windows.Forms.UserControl

    'UserControl überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                m_objSpell = Nothing
                Browser.Dispose()
                BrowserPreview.Dispose()
                Timer.Dispose()
                TimerPreviewDelay.Dispose()
                lblMessage.Dispose()
            End If
        Catch
        End Try

        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If

        Catch
        End Try


        Try
            MyBase.Dispose(disposing)
        Catch ex As Exception
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    Friend WithEvents TimerPreviewDelay As System.Windows.Forms.Timer
    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents Browser As System.Windows.Forms.WebBrowser
    Friend WithEvents BrowserPreview As System.Windows.Forms.WebBrowser
    Friend WithEvents TimerInit As System.Windows.Forms.Timer
    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.Timer = New System.Windows.Forms.Timer(Me.components)
        Me.TimerPreviewDelay = New System.Windows.Forms.Timer(Me.components)
        Me.lblMessage = New System.Windows.Forms.Label
        Me.Browser = New System.Windows.Forms.WebBrowser
        Me.BrowserPreview = New System.Windows.Forms.WebBrowser
        Me.TimerInit = New System.Windows.Forms.Timer(Me.components)
        Me.TimerReadOnlyEventDelay = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'Timer
        '
        Me.Timer.Interval = 60000
        '
        'TimerPreviewDelay
        '
        Me.TimerPreviewDelay.Interval = 200
        '
        'lblMessage
        '
        Me.lblMessage.BackColor = System.Drawing.Color.White
        Me.lblMessage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblMessage.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMessage.Location = New System.Drawing.Point(0, 0)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(528, 344)
        Me.lblMessage.TabIndex = 2
        Me.lblMessage.Text = "pinEdit"
        Me.lblMessage.Visible = False
        '
        'Browser
        '
        Me.Browser.Location = New System.Drawing.Point(19, 53)
        Me.Browser.MinimumSize = New System.Drawing.Size(20, 20)
        Me.Browser.Name = "Browser"
        Me.Browser.Size = New System.Drawing.Size(296, 168)
        Me.Browser.TabIndex = 3
        '
        'BrowserPreview
        '
        Me.BrowserPreview.Location = New System.Drawing.Point(237, 3900)
        Me.BrowserPreview.MinimumSize = New System.Drawing.Size(20, 20)
        Me.BrowserPreview.Name = "BrowserPreview"
        Me.BrowserPreview.Size = New System.Drawing.Size(250, 250)
        Me.BrowserPreview.TabIndex = 4
        Me.BrowserPreview.Visible = False
        '
        'TimerInit
        '
        Me.TimerInit.Interval = 1500
        '
        'TimerReadOnlyEventDelay
        '
        Me.TimerReadOnlyEventDelay.Interval = 500
        '
        'pinEditWinFormControl
        '
        Me.AllowDrop = True
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.Controls.Add(Me.BrowserPreview)
        Me.Controls.Add(Me.Browser)
        Me.Controls.Add(Me.lblMessage)
        Me.Name = "pinEditWinFormControl"
        Me.Size = New System.Drawing.Size(528, 344)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Timer As System.Windows.Forms.Timer
    Friend WithEvents TimerReadOnlyEventDelay As System.Windows.Forms.Timer

End Class
