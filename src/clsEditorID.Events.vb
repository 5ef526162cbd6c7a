Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Framework

Partial Public Class clsEditorID

    ''' <summary>
    ''' The host calls this first, with its application. The command is disabled when the log can't be written;
    ''' otherwise the log's old lines are dropped and the editor's events are joined.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            m_pApp = CType(hook, IApplication)
            kirjutada_saab = HasAccess(GetLogFileName())
            If Not kirjutada_saab Then
                disable_command()
                Return
            End If
            ClearLogFile()
            DocNewOpenEditorId()
        Catch ex As Exception
            MyHandleError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the document and finds the editor. The event fields are WithEvents, so each handler is joined once
    ''' however often this runs.
    ''' </summary>
    Private Sub DocNewOpenEditorId()
        m_pMxDoc = m_pApp.Document
        m_docEvents = m_pMxDoc
        m_AVEvents = m_pMxDoc.FocusMap
        pUID.Value = "esriEditor.Editor"
        m_pEditor = m_pApp.FindExtensionByCLSID(pUID)
        m_pEditLayers = m_pEditor
        m_editEvents = m_pEditor
        m_editEvents2 = m_pEditor
    End Sub

    Private Sub m_editEvents_OnStartEditing() Handles m_editEvents.OnStartEditing
        Try
            Editing = True
            m_enabled = True
            LoadConf()
            EditorIDSetUp()
        Catch ex As Exception
            MyHandleError(ex)
        End Try
    End Sub

    Private Sub m_editEvents_OnStopEditing(ByVal Save As Boolean) Handles m_editEvents.OnStopEditing
        Editing = False
        StopEditingEditorId()
    End Sub
End Class
