' A settings dialog that is hidden rather than closed, so one instance keeps its state between
' showings. On OK, when data sources are in use and the call comes from a real click, it turns the
' chosen data and height source names into codes through EditorId and saves them to settings. If
' either code is unknown, editing is switched off and nothing more runs; otherwise EditorId
' reloads its configuration and sets itself up.
Option Strict Off
Option Explicit On

Imports System
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry

Partial Public Class InfoForm
	Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Must be assigned before any button is clicked, because every handler except Manuaal uses it.
    ''' </summary>
    Public EditorId As clsEditorID

	Private Sub CancelButton_Renamed_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CancelButton_Renamed.Click
            Me.Hide()
	End Sub
    Private Sub InfoForm_Closing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Cancelling the close keeps the instance alive, so it can be shown again.
        e.Cancel = True
        Me.Hide()
    End Sub

    Public Sub OKButton_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OKButton.Click

        If Not clsEditorID.DSDict Is Nothing AndAlso My.Settings.Use_Datasources AndAlso Not eventSender Is Nothing Then
            Dim Allikas As String

            ' FindDSCode returns -1 for an unknown name. In that case the saved setting is used,
            ' so the check below fails only if the saved value is also -1.
            If EditorId.FindDSCode(DataSourceCombo.Text) <> -1 Then
                EditorId.DataSourceCode = EditorId.FindDSCode(DataSourceCombo.Text)
                My.Settings.Datasource = EditorId.FindDSCode(DataSourceCombo.Text)
                My.Settings.Save()
            Else
                EditorId.DataSourceCode = Convert.ToInt16(My.Settings.Datasource)
            End If

            If EditorId.DataSourceCode = -1 Then
                EditorId.setM_checked(False)
                clsEditorID.m_pOn = False
                Utils.LogError("Mingi jama andmeallikatega!", "E")
                MessageBox.Show("Mingi jama andmeallikatega!" & Environment.NewLine & "Allikas: " & DataSourceCombo.Text)
                Me.Hide()
                Exit Sub
            End If

            ' A disabled height combo means the height source is looked up by the data source
            ' name.
            If HeightSourceCombo.Enabled Then
                Allikas = HeightSourceCombo.Text
            Else
                Allikas = DataSourceCombo.Text
            End If

            EditorId.HeightSourceCode = EditorId.FindHSCode(Allikas)
            If EditorId.HeightSourceCode = -1 Then
                EditorId.setM_checked(False)
                clsEditorID.m_pOn = False
                Utils.LogError("Mingi jama kõrgusallikatega!", "E")
                MessageBox.Show("Mingi jama kõrgusallikatega!" & Environment.NewLine & "Allikas: " & Allikas)
                Me.Hide()
                Exit Sub
            End If
            My.Settings.Heightsource = CDec(EditorId.HeightSourceCode)
        End If

        ' A Nothing sender skips the source lookup above. ConfForm.viga then decides whether setup
        ' is aborted.
        If eventSender Is Nothing And ConfForm.viga Then
            EditorId.setM_checked(False)
            clsEditorID.m_pOn = False
            Me.Hide()
            Exit Sub
        End If
        EditorId.LoadConf()
        EditorId.EditorIDSetUp()
        Me.Hide()
    End Sub

    Private Sub ConfB_Click(sender As Object, e As EventArgs) Handles ConfB.Click

        EditorId.ConfDialog.GetMySettingsValues(Me, EditorId)

    End Sub

    Private Sub Manuaal_Click(sender As Object, e As EventArgs) Handles Manuaal.Click
        Try
            ' The manual is expected beside the application's executable. Any failure to start it
            ' shows an information message instead.
            Process.Start(My.Application.Info.DirectoryPath & "\editorid_etak.pdf")
        Catch ex As Exception
            MessageBox.Show("Ei leitud programmi kasutusjuhendi (.pdf formaadis) avamiseks", "ETAK Editor ID", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try

    End Sub
End Class
