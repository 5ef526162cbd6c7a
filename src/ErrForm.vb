Option Strict Off
Option Explicit On

''' <summary>
''' Lists the errors that the quality check finds on save, one row for each error (or error location):
''' class, ID, field and test. Closing only hides it, as InfoForm does.
''' </summary>
Public Class ErrForm
    Inherits System.Windows.Forms.Form
    Public WithEvents TestErrors As New ListView With {.View = View.Details, .Dock = DockStyle.Fill, .FullRowSelect = True}

    Public Sub New()
        MyBase.New()
        Me.Text = "ABKontroll"
        Me.ClientSize = New System.Drawing.Size(520, 260)
        TestErrors.Columns.Add("Nähtusklass", 120)
        TestErrors.Columns.Add("ID", 80)
        TestErrors.Columns.Add("Atribuut", 110)
        TestErrors.Columns.Add("Test", 190)
        Me.Controls.Add(TestErrors)
    End Sub

    ''' <summary>
    ''' The ID column is headed by the ID field that the quality check's configuration names.
    ''' </summary>
    Public Sub SetIDFieldName(ByVal IDFieldName As String)
        TestErrors.Columns(1).Text = IDFieldName
    End Sub

    Private Sub ErrForm_Closing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        e.Cancel = True
        Me.Hide()
    End Sub
End Class
