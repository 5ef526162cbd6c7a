Option Strict Off
Option Explicit On

''' <summary>
''' The settings dialog behind InfoForm's Seaded button: My.Settings in a property grid. Salvesta saves them and
''' reapplies the configuration; a failure sets viga and shows its message in errlabel. Loobu reloads the saved settings.
''' </summary>
Public Class ConfForm
    Inherits System.Windows.Forms.Form
    Public Shared viga As Boolean
    Public errlabel As New Label With {.Dock = DockStyle.Bottom, .Height = 40, .ForeColor = Color.Red}
    Private Grid As New PropertyGrid With {.Dock = DockStyle.Fill, .ToolbarVisible = False}
    Private WithEvents SaveButton As New Button With {.Text = "Salvesta", .Dock = DockStyle.Bottom}
    Private WithEvents CancelButton_Renamed As New Button With {.Text = "Loobu", .Dock = DockStyle.Bottom}
    Private Info As InfoForm

    Public Sub New()
        MyBase.New()
        Me.Text = "ETAK EditorID seaded"
        Me.ClientSize = New System.Drawing.Size(420, 520)
        Me.Controls.Add(Grid)
        Me.Controls.Add(errlabel)
        Me.Controls.Add(SaveButton)
        Me.Controls.Add(CancelButton_Renamed)
    End Sub

    ''' <summary>
    ''' Shows the current settings, and in errlabel the last error of setup.
    ''' </summary>
    Public Sub GetMySettingsValues(ByVal InfoDialog As InfoForm, ByVal EditorId As clsEditorID)
        Info = InfoDialog
        errlabel.Text = EditorId.errlabel_text
        Grid.SelectedObject = My.Settings
        Me.Show()
    End Sub

    Private Sub SaveButton_Click(sender As Object, e As EventArgs) Handles SaveButton.Click
        viga = False
        Try
            My.Settings.Save()
            errlabel.Text = ""
        Catch ex As Exception
            viga = True
            errlabel.Text = ex.Message
        End Try
        Info.OKButton_Click(Nothing, Nothing)
        If Not viga Then Me.Hide()
    End Sub

    Private Sub CancelButton_Renamed_Click(sender As Object, e As EventArgs) Handles CancelButton_Renamed.Click
        My.Settings.Reload()
        Me.Hide()
    End Sub

    Private Sub ConfForm_Closing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        e.Cancel = True
        My.Settings.Reload()
        Me.Hide()
    End Sub
End Class
