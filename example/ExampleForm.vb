''' <summary>
''' Hosts the editor control filling an 800 by 600 window. On Load it sets the control's folder to
''' the startup path, gives it starting HTML, then calls Initialize. Main runs the form on an STA
''' thread.
''' </summary>
Public Class ExampleForm
    Inherits Form

    Private ReadOnly Editor As New Solberix.Components.Desktop.pinEdit.pinEditWinFormControl

    Public Sub New()
        Text = "pinEdit example"
        Size = New Drawing.Size(800, 600)
        Editor.Dock = DockStyle.Fill
        Controls.Add(Editor)
    End Sub

    Private Sub ExampleForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Editor.EditorDirectory = Application.StartupPath
        Editor.Text = "<p>Hello from <b>pinEdit</b>.</p>"
        Editor.Initialize()
    End Sub

    <STAThread()>
    Public Shared Sub Main()
        Application.Run(New ExampleForm)
    End Sub
End Class
