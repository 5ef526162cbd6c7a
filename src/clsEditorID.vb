' Stamps editor identity, timestamps, a database-sequence ID and data/height source codes onto
' features while an ArcMap edit session is running. LoadConf reads the settings, and EditorIDSetUp
' checks the edit workspace, fills the source lookups through FillCombo and builds per-layer field
' indexes through GetFieldInfo into m_pLayerFields. The edit event handlers then call
' UpdateEditorID, which reads those indexes and calls UpdateIDField, and deletions are written to
' a separate log table. The shared m_pOn flag gates every edit handler. The shared DSDict and
' HSDict feed the info form. LoadConf must run before setup, because setup reads the table, field
' and sequence names that LoadConf fills in.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports abkontroll
Imports System.IO

<Guid("CCE896A0-2AA6-454F-983A-23B3C99EAB17"), _
 ClassInterface(ClassInterfaceType.None), _
 ProgId("EditorID.clsEditorID")> _
Partial Public Class clsEditorID
    Inherits BaseCommand


#Region "COM GUIDs"
    ' These GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.

    Public Const ClassId As String = "CCE896A0-2AA6-454F-983A-23B3C99EAB17"
    Public Const InterfaceId As String = "E24BECF2-B133-43DA-AC38-2ABC7C6B1B90"
    Public Const EventsId As String = "30AB7CFE-F7A4-46B0-A0DD-F71CE72B2E9C"

#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs during COM registration of the assembly and adds the class to the ArcMap commands
    ''' category, so the command can be placed on a toolbar.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces in the format string produce literal braces, so the key reads as the
        ' CLSID with the GUID wrapped in braces.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

#Region "Klassi muutujad"
    Private Const c_sModuleFileName As String = "clsEditorID.cls"
    Private m_pApp As IApplication
    Private m_bCommandInUse As Boolean
    ''' <summary>
    ''' The handlers below bind through Handles clauses, so each one fires only while its WithEvents
    ''' field holds an event source.
    ''' </summary>
    Private WithEvents m_docEvents As IDocumentEvents_Event
    Private WithEvents m_AVEvents As IActiveViewEvents_Event
    Private WithEvents m_editEvents As IEditEvents_Event
    Private WithEvents m_editEvents2 As IEditEvents2_Event
    ''' <summary>
    ''' Shared, so every instance and the other classes of the add-in read the same document and
    ''' editor.
    ''' </summary>
    Public Shared m_pMxDoc As IMxDocument
    Public Shared m_pEditor As IEditor
    Private changes As Dictionary(Of String, String)
    ''' <summary>
    ''' The editor cast to IEditLayers. Setup uses it to test which map layers are editable in the
    ''' current session.
    ''' </summary>
    Private m_pEditLayers As IEditLayers
    ''' <summary>
    ''' Keyed by dataset name, it holds one clsFieldInfo for each editable layer that passed the
    ''' field checks. EditorIDSetUp rebuilds it on every run. UpdateEditorID and OnDeleteFeature
    ''' look it up by the name of the edited object's class.
    ''' </summary>
    Private m_pLayerFields As Collection
    Private m_pRDBMSuser As String
    ''' <summary>
    ''' Set from GetUserName during setup and written as creator, updater and deleter.
    ''' </summary>
    Private m_puser As String
    ''' <summary>
    ''' Deletion log table opened from DelItemsTable during setup. It stays unset when the setting
    ''' is empty or the table cannot be opened.
    ''' </summary>
    Private m_Table As ITable
    Private DelItemsTable As String
    Private del_dict As New Dictionary(Of Integer, DateTime)
    ''' <summary>
    ''' Number of unsaved changes allowed before the warning. Setup replaces it with the Masschanges
    ''' setting unless that setting is 0.
    ''' </summary>
    Private masschange_level As Integer = 500
    Private count_changes As Integer

    ''' <summary>
    ''' Read from settings, then cleared for the session if loading the ABKontroll tests fails
    ''' during setup.
    ''' </summary>
    Private Use_ABKontroll As Boolean
    Private Use_ABKontrollLayers As Boolean
    Private LogAll As Boolean
    Public Shared fieldnames_errmsg As String
    ''' <summary>
    ''' One pair per ABKontroll feature class, keyed by the upper-cased class name.
    ''' </summary>
    Public Shared cls_tp As List(Of KeyValuePair(Of String, abkontroll.FeatureClass))
    Public Shared TP As abkontroll.FeatureClass

    Private Fld As abkontroll.Field
    ''' <summary>
    ''' Expected in the form schema.sequence. CheckIDSequence rejects any value without a dot.
    ''' </summary>
    Private SeqName As String
    Private DataSourceTable As String
    Public HeightSourceTable As String
    Private DataSourceNameField As String
    Private DataSourceCodeField As String
    Private HeightSourceCodeField As String
    ''' <summary>
    ''' True when the data source and height source table names match without regard to case. The
    ''' height source code then comes from the data source row.
    ''' </summary>
    Public Shared DSHSOneTable As Boolean
    Public UseDataSources As Boolean
    ''' <summary>
    ''' True only when CheckIDSequence finds the configured sequence. It decides whether new IDs
    ''' come from the sequence or are set to -1.
    ''' </summary>
    Private FullETAK As Boolean
    ''' <summary>
    ''' The settings text is converted through Val and CShort, so text that is not numeric yields 0.
    ''' </summary>
    Public DataSourceCode As Short
    Public HeightSourceCode As Short
    ''' <summary>
    ''' Maps each logical field key from clsFieldInfo.Fields to the database field name read from
    ''' settings.
    ''' </summary>
    Private DBFieldNames As Collection
    Public pUID As UID = New UIDClass()
    Private Editing As Boolean
    Friend InfoDialog As InfoForm
    Friend ErrDialog As ErrForm
    Friend ConfDialog As ConfForm
    Private ActiveBitmap As Bitmap
    Private InactiveBitmap As Bitmap
    Public errlabel_text As String = ""
    
#End Region

#Region "Variables"
    ' Sets whether app is ON or OFF, default = Off (False)
    ''' <summary>
    ''' Shared, so all instances of the command see the same on/off state.
    ''' </summary>
    Public Shared Property m_pOn As Boolean

    ''' <summary>
    ''' Both dictionaries are keyed by the code as a string, and each value is a DataSource.
    ''' FillCombo replaces them on each load, and a failed load leaves them Nothing.
    ''' </summary>
    Public Shared HSDict As New Dictionary(Of String, Object)
    Public Shared DSDict As New Dictionary(Of String, Object)

    Public Shared kirjutada_saab As Boolean = True
#End Region

    ''' <summary>
    ''' Keeps the command's checked state and its icon in step.
    ''' </summary>
    Public Sub setM_checked(ByVal Check As Boolean)
        m_checked = Check
        Me.ChangeIcon(Check)
    End Sub

    Public Sub disable_command()
        m_enabled = False
        System.Windows.Forms.Application.Exit()
    End Sub

#Region "Class Construction / Destruction"
    ''' <summary>
    ''' The caption and tooltip carry the running assembly version. The two bitmaps are embedded
    ''' resources looked up relative to the type. The command starts with the inactive icon.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_category = "QUADAZA"
        m_caption = "ETAK EditorID"
        m_message = "ETAK EditorID v. " + System.Reflection.Assembly.GetExecutingAssembly.GetName().Version.ToString()
        m_toolTip = "ETAK EditorID v. " + System.Reflection.Assembly.GetExecutingAssembly.GetName().Version.ToString()
        m_name = "ETAKEditorID"
        m_enabled = False
        m_checked = False
        If Editing Then
            m_enabled = True
        End If
        ActiveBitmap = New Bitmap(MyBase.GetType(), "clsEditorID.bmp")
        InactiveBitmap = New Bitmap(MyBase.GetType(), "InactiveclsEditorID.bmp")
        m_bitmap = InactiveBitmap
        ' The three dialogs are created once here and reused for the life of the command.
        InfoDialog = New InfoForm()
        ConfDialog = New ConfForm()
        ErrDialog = New ErrForm()
    End Sub

    ''' <summary>
    ''' Builds a fresh bitmap from the embedded resource on every call. A failure is only traced, so
    ''' an icon problem never stops the caller.
    ''' </summary>
    Public Sub ChangeIcon(ByVal Active As Boolean)
        Try
            If Active Then
                MyBase.UpdateBitmap(New Bitmap(Me.GetType(), "clsEditorID.bmp"))
            Else
                MyBase.UpdateBitmap(New Bitmap(Me.GetType(), "InactiveclsEditorID.bmp"))
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub
#End Region

#Region "Document Events"
    ''' <summary>
    ''' Hides the dialogs and releases the COM references to the editor and document when the map
    ''' document closes.
    ''' </summary>
    Private Sub m_docEvents_CloseDocument() Handles m_docEvents.CloseDocument
        Try
            CloseDocumentEditorId()
        Catch ex As Exception
            MyHandleError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reinitialises for the new document and leaves the command disabled.
    ''' </summary>
    Private Sub m_docEvents_NewDocument() Handles m_docEvents.NewDocument
        Try
            DocNewOpenEditorId()
            m_enabled = False
        Catch ex As Exception
            MyHandleError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' After reinitialising, removes layers with the abvead_ prefixes that are still in the saved
    ''' document. Each name is looked up twice, once to test and once to delete.
    ''' </summary>
    Private Sub m_docEvents_OpenDocument() Handles m_docEvents.OpenDocument
        Try
            DocNewOpenEditorId()
            Dim LRMap As IMap = m_pMxDoc.FocusMap
            ' FIX TO ABV_Avalik nimetuste muutmine
            If GetLayerByName(m_pMxDoc, "abvead_p") IsNot Nothing Then LRMap.DeleteLayer(GetLayerByName(m_pMxDoc, "abvead_p"))
            If GetLayerByName(m_pMxDoc, "abvead_j") IsNot Nothing Then LRMap.DeleteLayer(GetLayerByName(m_pMxDoc, "abvead_j"))
            If GetLayerByName(m_pMxDoc, "abvead_a") IsNot Nothing Then LRMap.DeleteLayer(GetLayerByName(m_pMxDoc, "abvead_a"))
            If GetLayerByName(m_pMxDoc, "abvead_vp") IsNot Nothing Then LRMap.DeleteLayer(GetLayerByName(m_pMxDoc, "abvead_vp"))
        Catch ex As Exception
            MyHandleError(ex)
        End Try
    End Sub

#End Region

#Region "Edit Events"
    ''' <summary>
    ''' Does nothing while the add-in is off. Otherwise it counts the edit, may show the mass-change
    ''' warning, and stamps the feature with Create False, so protected fields are restored first.
    ''' </summary>
    Private Sub m_editEvents_OnChangeFeature(ByVal obj As ESRI.ArcGIS.Geodatabase.IObject) Handles m_editEvents.OnChangeFeature
        Try
            If m_pOn = False Then Return
            count_changes += 1
            massChanges()

            UpdateEditorID(obj, False)
        Catch ex As Exception
            MyHandleError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Create True clears every managed field before stamping, so the new feature gets its own
    ''' creator, times, ID and source codes.
    ''' </summary>
    Private Sub m_editEvents_OnCreateFeature(ByVal obj As ESRI.ArcGIS.Geodatabase.IObject) Handles m_editEvents.OnCreateFeature
        Try
            If m_pOn = False Then Return
            count_changes += 1
            massChanges()
            UpdateEditorID(obj, True)
        Catch ex As Exception
            MyHandleError(ex)
        End Try
    End Sub

    Private Sub massChanges()
        ' The warning fires after masschange_level + 1 unsaved changes. The counter then restarts
        ' at 0, so with 500 it comes again at the 1002nd change. In this class it is reset only
        ' here, not on save.
        If count_changes > masschange_level Then
            ' The message box is modal, so the edit event waits until the user dismisses it.
            MsgBox("Hoiatus!  Oled salvestamata muutnud rohkem kui " & masschange_level & " objekti!" _
                   & Environment.NewLine _
                   & "Kui soovid redigeerimised tühistada, siis katkesta muutmissessioon salvestamata.", MsgBoxStyle.OkOnly)
            count_changes = 0
        End If
    End Sub

    ''' <summary>
    ''' Checks if the data being edited is in Editor's selected workspace
    ''' If it is NOT, then new features of that layer will NOT be updated
    ''' </summary>
    ''' <param name="pFtrLyr">Current layer</param>
    ''' <returns></returns>
    Private Function AddedLayerInEditLayers(ByVal pFtrLyr As IFeatureLayer) As Boolean
        ' Returns False only for a layer whose workspace path equals the edit workspace path and
        ' that the editor reports as not editable. Example: a layer from another geodatabase added
        ' mid-session has a different path and returns True, so no warning is shown for it.
        Dim added As Boolean = True
        Dim pDs As IDataset
        pDs = pFtrLyr.FeatureClass
        If m_pEditor.EditWorkspace.PathName = pDs.Workspace.PathName Then
            ' Datasets have the same workspace
            ' Get the IEditLayer3 interface
            ' and check if this layer is editable
            Dim pEdL As IEditLayers
            pEdL = m_pEditor
            If pEdL.IsEditable(pFtrLyr) = False Then
                added = False
            Else
            End If
        Else
        End If
        Return added
    End Function

    ''' <summary>
    ''' Every added feature layer except the abvead_ check-result layers reruns the whole setup.
    ''' That rebuilds m_pLayerFields and resets m_pOn before the editability warning is tested.
    ''' </summary>
    Private Sub m_ActiveViewEventsItemAdded(ByVal obj As Object) Handles m_AVEvents.ItemAdded
        Try
            If TypeOf (obj) Is IFeatureLayer Then
                Dim pFtrLyr As IFeatureLayer = obj

                If pFtrLyr.Name.StartsWith("abvead_") Then
                    Return    ' Tegemist on abkontrolli veakihtidega
                End If
                EditorIDSetUp()
                If Not AddedLayerInEditLayers(pFtrLyr) Then
                    MsgBox("Andmekiht lisati edit sessiooni ajal. " & vbCrLf _
                        & "Kui soovid lisatud andmekihti lisada edit sessiooni, siis tee uuesti" & _
                           " Stop editing/ Start editing", MsgBoxStyle.OkOnly, "Hoiatus!")
                End If
            End If
            ' Returns whether the add-in is on or off. Nothing follows this check in the method.
            If m_pOn = False Then
                Return
            End If
        Catch ex As Exception
            MyHandleError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes an audit row with the ID, the class alias, the user and the time into the deletion
    ''' table. Two cases write no row and stay silent: a class missing from m_pLayerFields makes the
    ''' lookup throw, and an unopened table makes the insert throw. In both cases the empty Catch
    ''' blocks swallow the error and the delete goes ahead.
    ''' </summary>
    Private Sub m_editEvents_OnDeleteFeature(ByVal obj As ESRI.ArcGIS.Geodatabase.IObject) Handles m_editEvents.OnDeleteFeature
        Try
            Dim pFeat As IFeature = CType(obj, IFeature)
            If m_pOn = False Then
                Return
            End If
            count_changes += 1
            massChanges()

            Dim pRowBuf As IRowBuffer
            Dim pCursor As ICursor
            Dim lngIDFld As Long
            Dim lngKusFld As Long
            Dim lngDateFld As Long
            Dim lngCatFld As Long
            ' Insert row in edit table
            Dim pFDS As IDataset = obj.Class
            ' Looks up the deleted object's field indexes by its dataset name, the same key that
            ' setup used to fill m_pLayerFields.
            Dim fieldinfo As clsFieldInfo = CType(m_pLayerFields.Item(pFDS.Name), clsFieldInfo)

            Try
                pCursor = m_Table.Insert(True)
                pRowBuf = m_Table.CreateRowBuffer
                ' The columns are found by fixed names, so the deletion table needs etak_id,
                ' kustutaja, kuupaev and andmekiht columns.
                lngIDFld = m_Table.FindField("etak_id")
                lngKusFld = m_Table.FindField("kustutaja")
                lngDateFld = m_Table.FindField("kuupaev")
                lngCatFld = m_Table.FindField("andmekiht")
                ' Copies the ID from the feature while it still exists, using the index resolved
                ' during setup.
                pRowBuf.Value(lngIDFld) = obj.Value(fieldinfo.IDFieldIndex)
                pRowBuf.Value(lngCatFld) = pFeat.Class.AliasName.ToString
                pRowBuf.Value(lngKusFld) = m_puser
                pRowBuf.Value(lngDateFld) = Now
                ' The deletion has already passed the check in massChanges. Decrementing here
                ' means the logged delete adds nothing to the tally carried into later edits.
                count_changes -= 1
                ' The cursor was opened with buffering on, so Flush is what pushes the row into
                ' the table. Releasing the cursor and buffer frees them now instead of waiting for
                ' garbage collection.
                pCursor.InsertRow(pRowBuf)
                pCursor.Flush()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRowBuf)
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' ABKontroll runs only when the session is being saved, the add-in is on and checks are
    ''' enabled in settings. Stopping without saving skips it.
    ''' </summary>
    Private Sub m_editEvents2_BeforeStopEditing(ByVal Save As Boolean) Handles m_editEvents2.BeforeStopEditing
        If Use_ABKontroll And Save And m_pOn Then RunABKontroll(False, m_pEditor, ErrDialog)
    End Sub

#End Region

    ''' <summary>
    ''' Selects the combo item that matches the configured data source code. FillCombo builds both
    ''' the dictionary names and the combo items as Name(Code), so a row named X with code 3 matches
    ''' the item "X(3)". If the code is missing, it shows, logs and stores a message and returns
    ''' with the selection unchanged. The parameters shadow the shared fields of the same names.
    ''' </summary>
    Public Sub DSDictSelect(ByVal DSDict As Dictionary(Of String, Object), ByVal DataSourceCode As Short)


        If DSDict Is Nothing Then Return

        Dim pDataSource As Object
        Dim DSSelectionName As String
        Dim i As Object

        Dim msg As Object

        ' Get the Datasource Name, based on the code from data file

        If DSDict.ContainsKey(CStr(DataSourceCode)) = True Then
            pDataSource = DSDict.Item(CStr(DataSourceCode))
            DSSelectionName = pDataSource.Name
        Else
            ' Check, if we use one table for both Datasources and Heightsources
            If DSHSOneTable Then
                msg = "Kontrolli andmeallika (kood " & DataSourceCode & ") ja kõrgusallika koodi väärtust."
                errlabel_text = msg
            Else
                msg = "Ei leita andmeallikat (kood " & DataSourceCode & ")!"
                errlabel_text = msg
            End If
            LogError(msg, "E")
            MsgBox(msg, MsgBoxStyle.Information, "Viga")
            Return
        End If
        ' With Option Strict Off, the comparison is late-bound on the combo item objects.
        For i = 0 To InfoDialog.DataSourceCombo.Items.Count - 1
            If InfoDialog.DataSourceCombo.Items.Item(i) = DSSelectionName Then
                InfoDialog.DataSourceCombo.SelectedIndex = i           ' Show proper value in combo box
                Exit For
            End If
        Next i
        InfoDialog.Refresh()
    End Sub

    ''' <summary>
    ''' Fills the info form from the current state. The status text depends on m_pOn and FullETAK,
    ''' and the command is unchecked whenever the add-in is off.
    ''' </summary>
    Private Sub FillInfoForm()
        Dim msg As Object
        Dim s As Object = Nothing
        Dim HSSelectionName As String
        Dim i As Short
        Dim status As String
        Dim IDinfo As String = ""
        Dim username As String
        ' A user name of one character or less is shown as blank, the same rule UpdateEditorID
        ' uses for the updater field.
        If m_puser.Length > 1 Then
            username = m_puser
        Else
            username = ""
        End If
        If m_pOn Then
            InfoDialog.StatusLabel.ForeColor = Drawing.Color.Black
            If FullETAK Then
                status = "TÖÖTAB"
                IDinfo = "(täidab ID välju)"
                InfoDialog.IDInfo.ForeColor = Drawing.Color.Black
            Else
                status = "TÖÖTAB"
                IDinfo = "(ei täida ID välju)"
                InfoDialog.IDInfo.ForeColor = Drawing.Color.Red
            End If
        Else
            status = "EI TÖÖTA"
            InfoDialog.StatusLabel.ForeColor = Drawing.Color.Red
            InfoDialog.IDInfo.ForeColor = Drawing.Color.Black
            setM_checked(False)
        End If
        ' The abkontroll version is read from the assembly that holds its Test type and shown
        ' under the add-in's own version.
        Dim aN As System.Reflection.AssemblyName = GetType(abkontroll.Test).Assembly.GetName()


        InfoDialog.VersionLabel.Text = My.Application.Info.Version.Major & "." & _
                                       My.Application.Info.Version.Minor & "." & _
                                       My.Application.Info.Version.Build & vbCrLf & _
                                       "ABKontroll v." & aN.Version.Major & "." & _
                                       aN.Version.Minor & "." & _
                                       aN.Version.Build

        InfoDialog.UserLabel.Text = username
        InfoDialog.StatusLabel.Text = status
        InfoDialog.IDInfo.Text = IDinfo
        ' Gives the form a reference back to this command.
        InfoDialog.EditorId = Me
        '****************************
        If UseDataSources = True Then
            InfoDialog.DataSourceCombo.Enabled = True
            ' In one-table mode the height source follows the chosen data source row, so its combo
            ' is disabled.
            If DSHSOneTable Then
                InfoDialog.HeightSourceCombo.Enabled = False
            Else
                InfoDialog.HeightSourceCombo.Enabled = True
            End If
        Else
            InfoDialog.DataSourceCombo.Enabled = False
            InfoDialog.HeightSourceCombo.Enabled = False
        End If

        DSDictSelect(DSDict, DataSourceCode)

        If DSHSOneTable = False Then
            ' With separate tables, the height source combo and the shared HSDict are reloaded
            ' from the table on every form fill. If that load fails, the message is shown and
            ' HSSelectionName stays unset, so the loop below selects nothing.
            HSDict = FillCombo(HeightSourceTable, InfoDialog.HeightSourceCombo, DataSourceNameField, HeightSourceCodeField)

            If HSDict IsNot Nothing AndAlso HSDict.ContainsKey(CStr(HeightSourceCode)) = True Then
                s = HSDict.Item(CStr(HeightSourceCode))
                HSSelectionName = s.Name
            Else
                msg = "Ei leita kõrgusallika nime (kood " & HeightSourceCode & ")!"
                errlabel_text = msg
                LogError(CStr(msg), "E")
                MsgBox(msg, MsgBoxStyle.Information, "Viga")
            End If
            For i = 0 To InfoDialog.HeightSourceCombo.Items.Count - 1
                If InfoDialog.HeightSourceCombo.Items.Item(i) = HSSelectionName Then
                    InfoDialog.HeightSourceCombo.SelectedIndex = i
                    Exit For
                End If
            Next i
        End If
        ' When the add-in is off, both combos are disabled whatever the settings say.
        If m_pOn = False Then
            InfoDialog.DataSourceCombo.Enabled = False
            InfoDialog.HeightSourceCombo.Enabled = False
        End If
    End Sub

#Region "Command Events"
    ''' <summary>
    ''' Settings are reloaded on every click, so changed settings apply without a restart. If
    ''' filling or showing the form fails, the last error text goes onto the configuration dialog,
    ''' setup runs again and the check state is synced to m_pOn.
    ''' </summary>
    Public Overrides Sub OnClick()
        LoadConf()
        Try
            FillInfoForm()
            InfoDialog.Show()
        Catch ex As Exception
            ConfDialog.errlabel.Text = errlabel_text
            LoadConf()
            EditorIDSetUp()
            setM_checked(m_pOn)
        End Try
    End Sub
    Private Sub StopEditingEditorId()
        m_enabled = False
        If LogAll Then LogError("ETAKId stop editing", "I")
    End Sub
    ''' <summary>
    ''' Hides whichever dialogs exist, then releases the COM references to the edit layers, edit
    ''' events, editor and document. Any error is swallowed.
    ''' </summary>
    Private Sub CloseDocumentEditorId()
        Try
            If Not InfoDialog Is Nothing Then
                InfoDialog.Hide()
            End If
            If Not ConfDialog Is Nothing Then
                ConfDialog.Hide()
            End If
            If Not ErrDialog Is Nothing Then
                ErrDialog.Hide()
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(m_pEditLayers)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(m_editEvents)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(m_pEditor)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(m_pMxDoc)
        Catch
        End Try
    End Sub
#End Region

#Region "Seadistamine Setup"
    ''' <summary>
    ''' Validates the edit session and builds the state every stamping handler relies on. Each
    ''' failed check sets m_pOn False, updates the icon and refreshes the form before returning.
    ''' Exceptions go to the Catch, which does the same and reports the error.
    ''' </summary>
    Public Sub EditorIDSetUp()
        Dim pWorkspaceEdit As IWorkspaceEditControl
        Dim i As Integer
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim pFtrLyr As IFeatureLayer
        Dim pDataset As IDataset = Nothing
        Dim pFieldinfo As clsFieldInfo
        Dim msg As String
        Dim ds As DataSource
        Try
            If LogAll Then LogError("Setup", "I")
            ' Turned on at the start so the icon shows active during setup. Every failure path
            ' below turns it off again.
            m_pOn = True
            ChangeIcon(m_pOn)
            ' The layer collection is rebuilt from scratch, so layers removed from the map drop
            ' out on the next setup.
            m_pLayerFields = New Microsoft.VisualBasic.Collection
            If m_pEditor Is Nothing Then
                ' Siin läheb asi kummaliseks.
                ' Kui ollakse edit sessioonis, siis m_pEditor-i ei ole olemas ja tuleb otsida üles,

                DocNewOpenEditorId()
            Else
                m_pEditLayers = m_pEditor
            End If
            ' A folder-based edit workspace turns the add-in off before any database work is
            ' attempted.
            If m_pEditor.EditWorkspace.IsDirectory Then
                m_pOn = False
                ChangeIcon(m_pOn)
                If LogAll Then LogError("Redigeeritav töölaud on kataloog: " & m_pEditor.EditWorkspace.PathName, "I")
                FillInfoForm()
                Return
            End If
            pWorkspaceEdit = m_pEditor.EditWorkspace
            ' Store events are required on the edit workspace for the edits that follow.
            pWorkspaceEdit.SetStoreEventsRequired()

            ' Err.Raise jumps to the Catch below, so a missing edit session turns the add-in off
            ' and is reported through MyHandleError.
            If m_pEditor.EditState <> esriEditState.esriStateEditing Then Err.Raise(4199, "EditorIDSetUp", "ArcMap pole redigeerimismoodis")
            If m_pEditor.EditWorkspace Is Nothing Then Err.Raise(4199, "EditorIDSetup", "Vigane EditWorkspace")

            Try
                pFeatureWorkspace = CType(m_pEditor.EditWorkspace, IFeatureWorkspace)
                ' An empty table setting leaves m_Table unset, so deletions are not logged.
                If Not String.IsNullOrEmpty(DelItemsTable) Then
                    m_Table = pFeatureWorkspace.OpenTable(DelItemsTable)
                    If LogAll Then LogError("Logime kustutusi.", "I")
                Else
                    If LogAll Then LogError(String.Format("Kustutuste tabelit {0} ei leitud!", DelItemsTable), "W")
                End If
            Catch
                If LogAll Then LogError(String.Format("Kustutuste tabelit {0} ei leitud!", DelItemsTable), "W")
            End Try

            m_puser = GetUserName()
            If LogAll Then LogError(String.Format("Kasutaja: {0}", m_puser), "I")
            Try
                ' Any error in the sequence check counts as no sequence. New features then get -1
                ' as their ID.
                FullETAK = CheckIDSequence()
            Catch
                FullETAK = False
            End Try
            If LogAll Then
                If FullETAK Then
                    LogError("TERVIKLIK ETAK", "I")
                Else
                    LogError("ETAK ilma IDta", "W")
                End If
            End If

            ' Example: "schema.DS" and "SCHEMA.ds" compare equal after upper-casing, so both
            ' sources are read from one table.
            If DataSourceTable.ToUpper = HeightSourceTable.ToUpper Then
                DSHSOneTable = True
                If LogAll Then LogError("Andmeallikad ja kõrgusallikad asuvad ühes tabelis", "I")

            Else
                DSHSOneTable = False
                If LogAll Then LogError("Andmeallikad ja kõrgusallikad asuvad erinevates tabelites", "I")
            End If
            If DSHSOneTable Then
                ' In one-table mode FillCombo also reads the height source column. Rows with a
                ' null height source are left out of the dictionary.
                DSDict = FillCombo(DataSourceTable, InfoDialog.DataSourceCombo, DataSourceNameField, DataSourceCodeField, HeightSourceCodeField)
                If DSDict Is Nothing Then
                    m_pOn = False
                    ChangeIcon(m_pOn)
                    FullETAK = False
                    FillInfoForm()
                    Return
                End If
            Else
                DSDict = FillCombo(DataSourceTable, InfoDialog.DataSourceCombo, DataSourceNameField, DataSourceCodeField)
                If DSDict Is Nothing Then
                    m_pOn = False
                    ChangeIcon(m_pOn)
                    FullETAK = False
                    FillInfoForm()
                    Return
                End If
                HSDict = FillCombo(HeightSourceTable, InfoDialog.HeightSourceCombo, DataSourceNameField, HeightSourceCodeField)
                If HSDict Is Nothing Then
                    m_pOn = False
                    ChangeIcon(m_pOn)
                    FullETAK = False
                    FillInfoForm()
                    Return
                End If
            End If
            ' A setting of 0 keeps the default level of 500.
            If My.Settings.Masschanges = 0 Then
                masschange_level = 500
            Else
                masschange_level = My.Settings.Masschanges
            End If
            ' The configured data source code must exist in the loaded table, otherwise the add-in
            ' stays off.
            If Not DSDict.ContainsKey(CStr(DataSourceCode)) Then
                msg = "Andmeallikate tabelis puudub kood " & DataSourceCode & "!"
                LogError(msg, "E")
                m_pOn = False
                ChangeIcon(m_pOn)
                FullETAK = False
                FillInfoForm()
                Return
            End If
            If DSHSOneTable = False Then
                If Not HSDict.ContainsKey(CStr(HeightSourceCode)) Then
                    msg = "Kõrgusallikate tabelis puudub kood " & HeightSourceCode & "!"
                    LogError(msg, "E")
                    m_pOn = False
                    ChangeIcon(m_pOn)
                    FullETAK = False
                    FillInfoForm()
                    Return
                End If
            Else
                ' kui HSDict ja DSDict asuvad ühes tabelis, siis saab HS koodi DSDict-ist
                ds = DSDict.Item(CStr(DataSourceCode))
                ' Example: a data source row with code 5 whose height source column holds 2 makes
                ' HeightSourceCode 2, overriding the height source in settings.
                HeightSourceCode = ds.HeightSourceCode
            End If
            'Fill Editlayers collection
            For i = 0 To m_pMxDoc.FocusMap.LayerCount - 1
                If TypeOf m_pMxDoc.FocusMap.Layer(i) Is IFeatureLayer Then
                    pFtrLyr = m_pMxDoc.FocusMap.Layer(i)
                    If m_pEditLayers.IsEditable(pFtrLyr) Then
                        pDataset = pFtrLyr.FeatureClass
                        pFieldinfo = GetFieldInfo(pFtrLyr)
                        If pFieldinfo IsNot Nothing Then
                            Try
                                ' Collection.Add throws on a duplicate key, and the empty Catch
                                ' swallows it. When two layers show the same dataset, the first
                                ' one's field info is kept.
                                m_pLayerFields.Add(pFieldinfo, pDataset.Name)
                            Catch
                            End Try
                            If LogAll Then LogError("OK nähtusklass: " & pDataset.Name, "I")
                        Else
                            If LogAll Then LogError("FieldInfo tühi: " & pDataset.Name, "W")
                        End If
                    End If
                End If
            Next i
            ' With no usable layer the add-in stays off and the form is told to check the field
            ' names. Otherwise the ABKontroll tests are loaded, and a load failure turns
            ' ABKontroll off for this session.
            If m_pLayerFields.Count = 0 Then
                m_pOn = False
                fieldnames_errmsg = "* Kontrolli nõutavate atribuutväljade nimesid."

            Else
                m_pOn = True
                fieldnames_errmsg = ""
                If Use_ABKontroll Then Use_ABKontroll = GetABKontrollTests()
            End If
            setM_checked(m_pOn)
            FillInfoForm()
        Catch ex As Exception
            m_pOn = False
            setM_checked(m_pOn)
            FillInfoForm()
            Dim st As StackTrace = New StackTrace(ex, True)
            ' The frame comes from the bottom of the exception's trace, and its line number is
            ' appended to the logged message.
            Dim sf As StackFrame = st.GetFrame(st.FrameCount - 1)

            ' For this error number, with a dataset already reached in the layer loop, the log
            ' names that dataset as appearing more than once in the map legend.
            If Err.Number = 457 And pDataset IsNot Nothing Then
                LogError("EditorIDSetup clsEditorID.cls", pDataset.Name & " esineb legendis mitmekordselt.  ETAK EditorID ei suuda sellises situatsioonis töötada." & sf.GetFileLineNumber())
            Else
                MyHandleError(ex)
            End If
        End Try
    End Sub
    ''' <returns>The check succeeded</returns>
    Public Function CheckIDSequence() As Boolean
        Try
            If m_pEditor.EditWorkspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                Dim pFeatureWorkspace As IFeatureWorkspace
                pFeatureWorkspace = m_pEditor.EditWorkspace

                If SeqName = "" Then Return False

                Dim owner_name() As String = Split(SeqName, ".", 2)
                If UBound(owner_name) <> 1 Then
                    Dim msg As String = "Andmebaasiloenduri nimi peab olema antud koos skeemi nimega (skeem.loendur):" & vbCrLf & SeqName & " on vigane."
                    LogError(msg, "E")
                    MsgBox(msg, MsgBoxStyle.Exclamation, "Viga")
                    Return False
                End If
                Dim seq_name As String = owner_name(1)

                Dim pQueryDef As IQueryDef
                pQueryDef = pFeatureWorkspace.CreateQueryDef
                ' Only a count is selected, so the query returns a single row whose first value is
                ' the number of matching sequences.
                pQueryDef.SubFields = "count(1)"

                Dim pDBInfo As IDatabaseConnectionInfo2
                pDBInfo = pFeatureWorkspace
                If pDBInfo.ConnectionDBMS = esriConnectionDBMS.esriDBMS_Oracle Then
                    pQueryDef.WhereClause = "sequence_name='" & UCase(Replace(seq_name, "'", "''")) & "' AND sequence_owner = '" & UCase(Replace(owner_name(0), "'", "''")) & "'"
                    pQueryDef.Tables = "sys.all_sequences"
                ElseIf pDBInfo.ConnectionDBMS = esriConnectionDBMS.esriDBMS_PostgreSQL Then
                    pQueryDef.WhereClause = "relname = '" & Replace(owner_name(1), "'", "''") & "' and schemaname = '" & Replace(owner_name(0), "'", "''") & "'"
                    pQueryDef.Tables = "pg_catalog.pg_statio_all_sequences"
                Else
                    Return False
                End If

                Dim pCursor As ICursor
                Dim pRow As IRow

                pCursor = pQueryDef.Evaluate
                pRow = pCursor.NextRow

                If pRow Is Nothing Then
                    Return False
                End If

                ' The count's type depends on the database, so the comparison is late-bound.
                If pRow.Value(0) = 1 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            If LogAll Then LogError("Ei suuda kätte saada andmebaasiloendurit: " & ex.Message, "E")
        End Try
    End Function

    ''' <summary>
    ''' Populates Dictionary of Field Names.
    ''' </summary>
    ''' <param name="inFlayer">Layer that is examined for fields.</param>
    ''' <returns>Returns field info for a layer.</returns>
    Private Function GetFieldInfo(ByRef inFlayer As IFeatureLayer) As clsFieldInfo

        Dim pDS As IDataset
        Try
            pDS = inFlayer.FeatureClass
            Dim pField As Object
            Dim pFieldsNames As New clsFieldInfo
            Dim lngIndex As Integer
            Dim missing As Boolean
            Dim tp As esriFieldType

            '******************************************************
            pFieldsNames.SetFields()
            '*************************************************************
            ' Set FeatureLayer name
            pFieldsNames.FeatureName = inFlayer.Name

            missing = False

            For Each pField In pFieldsNames.Fields
                lngIndex = GetFieldIndex(inFlayer, DBFieldNames.Item(pField))
                If lngIndex = -1 Then
                    If LogAll Then LogError("Kihil " & pDS.Name & " puudub atribuut " & DBFieldNames.Item(pField), "E")
                    missing = True
                End If
                ' CallByName matches names without regard to case, so the key "id" sets the
                ' IDFieldIndex property.
                CallByName(pFieldsNames, pField & "FieldIndex", CallType.Set, lngIndex)
            Next
            ' Check if the extra fields that are absent in abkontroll feature class, exist and that these fields are OK
            For Each pField In pFieldsNames.Fields
                lngIndex = CallByName(pFieldsNames, pField & "FieldIndex", CallType.Get)
                If lngIndex <> -1 Then
                    tp = inFlayer.FeatureClass.Fields.Field(lngIndex).Type
                    Select Case pField
                        Case "id", "ds", "hs", "geomds"
                            If tp <> esriFieldType.esriFieldTypeInteger Then
                                missing = True
                                LogError("GetFieldInfo väli " & DBFieldNames.Item(pField) & " peab olema täisarv: kiht " & pDS.Name, "E")
                            End If
                        Case "creationtime", "updatetime"
                            If tp <> esriFieldType.esriFieldTypeDate Then
                                missing = True
                                LogError("GetFieldInfo väli " & DBFieldNames.Item(pField) & " peab olema kuupäev: kiht " & pDS.Name, "E")
                            End If
                        Case "creator", "updater"
                            If tp <> esriFieldType.esriFieldTypeString Then
                                missing = True
                                LogError("GetFieldInfo väli " & DBFieldNames.Item(pField) & " peab olema tekst: kiht " & pDS.Name, "E")
                            End If
                    End Select
                End If
            Next

            If missing Then
                Return Nothing
            Else
                ' A layer that passes also checks the command as a side effect.
                setM_checked(True)
                Return pFieldsNames
            End If
        Catch ex As Exception
            MyHandleError(ex)
            Return Nothing
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Updates EditorID and timestamps.  Sets the data source field to the data source code
    ''' and, when geometry is edited, the geometry data source and height source fields.
    ''' </summary>
    ''' <param name="obj">Feature to be updated.</param>
    ''' <param name="Create">True if feature is updated at creation</param>
    Private Sub UpdateEditorID(ByVal obj As ESRI.ArcGIS.Geodatabase.IObject, ByRef Create As Boolean)
        Dim pDS As IDataset
        Dim pFields As clsFieldInfo
        Dim strLayerName As String
        Dim dtNow As Date
        Dim strUser As String = ""
        Dim pRowChanges As IRowChanges
        Dim FieldName As Object
        Dim nL_f As Integer
        Dim pFC As IFeatureClass
        Dim pFeatureChanges As IFeatureChanges
        Dim totalfields As Short
        Dim foundchanges As Short
        Dim index As Short

        Dim msg1 As String
        Dim SHAPE_LENGTH_fld As String
        Dim SHAPE_AREA_fld As String
        Dim OID_NAME As String

        Try

            pDS = obj.Class
            If pDS.Type = esriDatasetType.esriDTTable Then Return

            pFC = obj.Class
            pFeatureChanges = obj
            strLayerName = pDS.Name

            pFields = m_pLayerFields.Item(strLayerName)

            If pFields Is Nothing Then
                Err.Raise(4197, "UpdateEditorID", "Kiht " & UCase(pDS.Name) & " ei ole automaatselt uuendatavate kihtide nimestikus.")
                ' Set all values to null if create
                ' EditorID must be empty also
            End If

            ' On create every managed field is cleared first, so values brought in by the creating
            ' operation are dropped. The stamping below then fills them again.
            If Create = True Then
                For Each FieldName In pFields.Fields
                    nL_f = CallByName(pFields, FieldName & "FieldIndex", CallType.Get)
                    obj.Value(nL_f) = Nothing
                Next
            Else
                ' Counts the fields the user changed. Shape, OID, area, length and global ID
                ' fields are left out of both the total and the change count.
                pRowChanges = obj
                foundchanges = 0
                totalfields = CShort(obj.Fields.FieldCount)

                If pFC.AreaField IsNot Nothing Then
                    SHAPE_AREA_fld = pFC.AreaField.Name
                Else
                    SHAPE_AREA_fld = ""
                End If
                If pFC.LengthField IsNot Nothing Then
                    SHAPE_LENGTH_fld = pFC.LengthField.Name
                Else
                    SHAPE_LENGTH_fld = ""
                End If

                If pFC.HasOID Then
                    OID_NAME = pFC.OIDFieldName
                Else
                    OID_NAME = ""
                End If

                For nL_f = 0 To obj.Fields.FieldCount - 1
                    FieldName = obj.Fields.Field(nL_f).Name
                    If FieldName = pFC.ShapeFieldName _
                               Or FieldName = OID_NAME _
                               Or FieldName = SHAPE_AREA_fld _
                               Or FieldName = SHAPE_LENGTH_fld _
                               Or obj.Fields.Field(nL_f).Type = esriFieldType.esriFieldTypeGlobalID Then
                        totalfields -= 1
                    ElseIf pRowChanges.ValueChanged(nL_f) Then
                        foundchanges += 1
                    End If
                Next

                ' Any change to a managed field is reverted to its original value and its name is
                ' added to the message. Example: on a layer with 10 fields and 4 excluded,
                ' totalfields is 6. If the user changed only the updater field, index and
                ' foundchanges are both 1, so the single-field message shows and the method
                ' returns without stamping.
                index = 0
                msg1 = ""
                For Each FieldName In pFields.Fields
                    nL_f = CallByName(pFields, FieldName & "FieldIndex", CallType.Get)

                    If nL_f <> -1 And pRowChanges.ValueChanged(nL_f) = True Then
                        'Reject attempted change to update fields
                        obj.Value(nL_f) = pRowChanges.OriginalValue(nL_f)
                        msg1 = msg1 & " " & UCase(DBFieldNames.Item(FieldName))

                        index += 1
                    End If
                Next
                If index = 1 Then
                    MsgBox("Väli" & msg1 & " ei ole kasutaja poolt muudetav!", MsgBoxStyle.Information)
                ElseIf index > 1 Then
                    ' The plural message is suppressed when every changed field was a managed one,
                    ' or when every counted field changed.
                    If index <> foundchanges And totalfields <> foundchanges Then
                        MsgBox("Väljad" & msg1 & " ei ole kasutaja poolt muudetavad!", MsgBoxStyle.Information)
                    End If
                End If
                ' With no other attribute change and an unchanged shape, the reverted values stand
                ' and no new stamp is written.
                If index = foundchanges And Not pFeatureChanges.ShapeChanged Then Return ' If no other changes attempted then quit
            End If


            'Get username
            If Len(m_puser) > 1 Then strUser = m_puser

            ' The updater and update time are written on every stamped edit. m_puser is used only
            ' when it is longer than one character; otherwise the updater is an empty string.
            obj.Value(pFields.UpdaterFieldIndex) = strUser

            'Set time stamp
            dtNow = Now
            obj.Value(pFields.UpdateTimeFieldIndex) = dtNow

            'if the creator is not set yet, set the creator
            'and creationtime fields
            If IsNothing(obj.Value(pFields.CreatorFieldIndex)) Then
                obj.Value(pFields.CreatorFieldIndex) = strUser
                obj.Value(pFields.CreationTimeFieldIndex) = dtNow
            ElseIf IsDBNull(obj.Value(pFields.CreatorFieldIndex)) = True Then
                obj.Value(pFields.CreatorFieldIndex) = strUser
                obj.Value(pFields.CreationTimeFieldIndex) = dtNow
            ElseIf TrimComplete(obj.Value(pFields.CreatorFieldIndex)) = "" Then
                obj.Value(pFields.CreatorFieldIndex) = strUser
                obj.Value(pFields.CreationTimeFieldIndex) = dtNow
            End If

            ' The ID is handled after the stamps, on both create and change.
            UpdateIDField(obj, pFields)


            ' The data source field is overwritten on every stamped edit. The geometry data source
            ' and height source fields change only when the shape changed.
            If UseDataSources Then
                obj.Value(pFields.DSFieldIndex) = DataSourceCode
                If pFeatureChanges.ShapeChanged Then
                    obj.Value(pFields.GeomDSFieldIndex) = DataSourceCode
                    obj.Value(pFields.HSFieldIndex) = HeightSourceCode
                End If
            End If

        Catch ex As Exception
            If Err.Number = 5 Then
                Return
            Else
                MyHandleError(ex)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Keeps any existing ID except null, 0 and -1. For those, it takes the next sequence value
    ''' when FullETAK is true and writes -1 otherwise. A -1 is itself treated as blank, so each
    ''' later stamped edit tries again for a real ID.
    ''' </summary>
    Private Sub UpdateIDField(ByVal obj As ESRI.ArcGIS.Geodatabase.IObject, ByRef Fields As clsFieldInfo)
        Try
            Dim pIDCursor As ICursor
            Dim pIDRow As IRow

            'Update ID field.  If ID blank, 0 or -1, insert new ID based on
            'database sequence
            Dim IDfromObj As Integer?
            If IsDBNull(obj.Value(Fields.IDFieldIndex)) Then
                IDfromObj = Nothing
            Else
                ' DirectCast into Integer? assumes the field value is boxed as an Integer, which
                ' GetFieldInfo's integer type check supports.
                IDfromObj = DirectCast(obj.Value(Fields.IDFieldIndex), Integer?)
            End If

            If (IsNothing(IDfromObj) Or (IDfromObj = 0) Or (IDfromObj = -1)) = True Then
                'if full ETAK then assign ID
                If FullETAK = True Then
                    Dim pQryDef As IQueryDef
                    Dim pFtrWksp As IFeatureWorkspace
                    pFtrWksp = m_pEditor.EditWorkspace
                    pQryDef = pFtrWksp.CreateQueryDef

                    Dim pDBInfo As IDatabaseConnectionInfo2
                    pDBInfo = pFtrWksp
                    If pDBInfo.ConnectionDBMS = esriConnectionDBMS.esriDBMS_Oracle Then
                        ' Oracle draws the next value of the schema-qualified sequence from
                        ' sys.dual, which has a single row.
                        pQryDef.SubFields = SeqName & ".NEXTVAL"
                        pQryDef.Tables = "sys.dual"
                    ElseIf pDBInfo.ConnectionDBMS = esriConnectionDBMS.esriDBMS_PostgreSQL Then
                        Dim owner_name() As String = Split(SeqName, ".", 2)
                        ' PostgreSQL calls nextval on the full schema.sequence name. The
                        ' statistics view is filtered to that one sequence so the query yields
                        ' exactly one row.
                        pQryDef.SubFields = String.Format("nextval('{0}')", Replace(SeqName, "'", "''"))
                        pQryDef.Tables = "pg_catalog.pg_statio_all_sequences"
                        pQryDef.WhereClause = String.Format("relname='{0}' and schemaname='{1}'", Replace(owner_name(1), "'", "''"), Replace(owner_name(0), "'", "''"))
                    Else
                        obj.Value(Fields.IDFieldIndex) = -1
                        Return
                    End If

                    pIDCursor = pQryDef.Evaluate()
                    pIDRow = pIDCursor.NextRow()

                    obj.Value(Fields.IDFieldIndex) = pIDRow.Value(0)
                Else
                    obj.Value(Fields.IDFieldIndex) = -1
                End If
            End If
        Catch ex As Exception
            MyHandleError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads every setting into fields. Boolean.Parse throws on text other than True or False, and
    ''' the Catch then logs it, leaving the settings after the failing one unread.
    ''' </summary>
    Public Sub LoadConf()
        Try
            Dim pDBFieldName As String
            Dim ScrapVal As Object
            Dim fields As clsFieldInfo
            Use_ABKontroll = Boolean.Parse(My.Settings.Use_ABKontroll)
            LogAll = Boolean.Parse(My.Settings.LogAll)
            SeqName = My.Settings.Sequence
            UseDataSources = Boolean.Parse(My.Settings.Use_Datasources)
            DataSourceCode = CShort(Val(My.Settings.Datasource))
            HeightSourceCode = CShort(Val(My.Settings.Heightsource))
            DataSourceTable = My.Settings.Ds_table
            HeightSourceTable = My.Settings.Hs_table
            DataSourceNameField = My.Settings.Ds_Table_Name_Field
            DataSourceCodeField = My.Settings.Ds_Table_Code_Field
            HeightSourceCodeField = My.Settings.Hs_Table_Code_Field
            DelItemsTable = My.Settings.Del_Table
            Use_ABKontrollLayers = Boolean.Parse(My.Settings.Use_ABKontrollLayers)
            ' Kui meil puudub HSCodeField, siis näitab see, et andmeallikate ja kõrgusallikate kood asub samas tulbas
            If HeightSourceCodeField = Nothing Then HeightSourceCodeField = DataSourceCodeField
            fields = New clsFieldInfo
            fields.SetFields()
            DBFieldNames = New Microsoft.VisualBasic.Collection
            For Each ScrapVal In fields.Fields
                ' Each logical key reads the setting named "<key>_Fieldname". A missing value
                ' falls back to "kala" and a warning is logged.
                pDBFieldName = CStr(CallByName(My.Settings, ScrapVal & "_Fieldname", CallType.Get))
                If pDBFieldName Is Nothing Then
                    pDBFieldName = "kala"
                End If
                If pDBFieldName = "kala" Then
                    LogError("Välja " & ScrapVal & " nime ei õnnestu häälestusfailist lugeda, kasutame vaikeväärtust " & """kala""", "W")
                End If
                DBFieldNames.Add(pDBFieldName, CType(ScrapVal, String))
            Next
        Catch ex As Exception
            MyHandleError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reverse lookup from a displayed name to its data source code through FindDictIndex. It
    ''' returns -1 on error.
    ''' </summary>
    Public Function FindDSCode(ByRef DSName As Object) As Object
        Try
            Return FindDictIndex(DSDict, DSName)
        Catch ex As Exception
            FindDSCode = -1
            MyHandleError(ex)
        End Try
    End Function
    ''' <summary>
    ''' In one-table mode, finds the data source row for the name and returns the height source code
    ''' stored on it. With separate tables it looks the name up in HSDict.
    ''' </summary>
    Public Function FindHSCode(ByRef DSName As Object) As Object
        Try
            Dim DScode As Integer
            Dim pDS As DataSource
            If DSHSOneTable Then
                DScode = FindDictIndex(DSDict, DSName)
                pDS = DSDict.Item(CStr(DScode))
                Return pDS.HeightSourceCode

            Else
                Return FindDictIndex(HSDict, DSName)
            End If
        Catch ex As Exception
            FindHSCode = -1
            MyHandleError(ex)
        End Try
    End Function
    Public Function FindUseHS(ByRef DSName As Object) As Boolean
        Try
            If DSHSOneTable Then
                Dim DScode As Integer = FindDictIndex(DSDict, DSName)
                Dim pDS As DataSource = DSDict.Item(CStr(DScode))
            Else
                ' Kui Heightsources ja Datasources asuvad erinevates tabelites, siis HS kood vajalik alati
                FindUseHS = True
            End If
        Catch ex As Exception
            MyHandleError(ex)
        End Try
        Return FindUseHS
    End Function
    ''' <summary>      
    ''' DBTable is a string identifying the table name in database
    ''' </summary>
    ''' <param name="DBTable">Table, from which the data is reflected</param>
    ''' <param name="Combo">Combobox control to be filled</param>
    ''' <param name="NameField">Name of field to be shown in combo</param>
    ''' <param name="CodeField">Names of code field, that uniquely identifies the value shown in combo</param>
    ''' <param name="HSCodeField">If datasources and heigtsources are stored in one table then HSCodeField holds the name of field, that denotes Heightsource</param>
    ''' <returns>Uniquely coded dictionary, which corresponds to combobox</returns>
    Public Function FillCombo(ByRef DBTable As String, ByRef Combo As System.Windows.Forms.ComboBox, ByRef NameField As String, ByRef CodeField As String, Optional ByRef HSCodeField As String = Nothing) As Dictionary(Of String, Object)
        errlabel_text = ""
        Try
            Dim pWorkspace As IFeatureWorkspace
            Dim pWorkspace2 As IWorkspace2
            Dim pTable As ITable
            Dim pCursor As ICursor
            Dim pQueryFilter As IQueryFilter
            Dim pRow As IRow
            Dim NindexName As Integer
            Dim NindexCode As Integer
            Dim NindexHSCode As Integer
            Dim DSDictionary As New Dictionary(Of String, Object)
            Dim DSCode As Short
            Dim DBMS As IDatabaseConnectionInfo2
            Dim pDS As DataSource
            Dim schemaArr As String()

            pWorkspace = m_pEditor.EditWorkspace
            schemaArr = Split(DBTable, ".")
            If m_pEditor.EditWorkspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                DBMS = CType(pWorkspace, IDatabaseConnectionInfo2)
                If DBMS.ConnectionDBMS = esriConnectionDBMS.esriDBMS_Oracle Then
                    If UBound(schemaArr) > 1 Then
                        errlabel_text = "Tabeli '" & DBTable & "' nimi ei vasta Oracle nõuetele!"
                        LogError(errlabel_text, "E")
                        Return Nothing
                    End If
                ElseIf DBMS.ConnectionDBMS = esriConnectionDBMS.esriDBMS_PostgreSQL Then
                    If UBound(schemaArr) > 2 Then
                        errlabel_text = "Tabeli '" & DBTable & "' nimi ei vasta PostgreSQL nõuetele!"
                        LogError(errlabel_text, "E")
                        Return Nothing
                    End If
                End If
            Else
                If UBound(schemaArr) > 0 Then
                    errlabel_text = "Tabeli '" & DBTable & "' nimi ei vasta nõuetele!"
                    MsgBox(errlabel_text & " EditorID lõpetab töö.", MsgBoxStyle.Critical, "EditorID viga")
                    LogError(errlabel_text, "E")
                    Return Nothing
                End If
            End If
            pWorkspace2 = CType(m_pEditor.EditWorkspace, IWorkspace2)

            ' The source may be either a table or a feature class. Only when neither exists is the
            ' add-in switched off.
            If pWorkspace2.NameExists(esriDatasetType.esriDTTable, DBTable) = False Then
                If pWorkspace2.NameExists(esriDatasetType.esriDTFeatureClass, DBTable) = False Then
                    errlabel_text = "Ei leita tabelit/nähtusklassi '" & DBTable & "'"
                    MsgBox(errlabel_text & " EditorID lõpetab töö.", MsgBoxStyle.Critical, "EditorID viga")
                    LogError(errlabel_text, "E")
                    m_pOn = False    ' Lülita Editor id välja
                    setM_checked(m_pOn)  ' muuda käsu ikoon mitteaktiivseks
                    Return Nothing
                End If
            End If
            pTable = pWorkspace.OpenTable(DBTable)
            pQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
            With pQueryFilter
                ' The subfields list only the columns needed, so the cursor reads the name, the
                ' code and, in one-table mode, the height source code.
                If HSCodeField <> Nothing Then
                    .SubFields = NameField + "," + CodeField + "," + HSCodeField
                Else
                    .SubFields = NameField + "," + CodeField
                End If
            End With
            NindexName = pTable.FindField(NameField)
            If NindexName = -1 Then
                errlabel_text = "Ei leita välja " & NameField & " tabelis " & DBTable
                MsgBox(errlabel_text & " EditorID lõpetab töö.", MsgBoxStyle.Critical, "EditorID viga")
                LogError(errlabel_text, "E")
                Return Nothing
            End If
            NindexCode = pTable.FindField(CodeField)
            If NindexCode = -1 Then
                errlabel_text = "Ei leita välja " & CodeField & " tabelis " & DBTable
                MsgBox(errlabel_text & " EditorID lõpetab töö.", MsgBoxStyle.Critical, "EditorID viga")
                LogError(errlabel_text, "E")
                Return Nothing

            End If
            If HSCodeField <> Nothing Then
                NindexHSCode = pTable.FindField(HSCodeField)
                If NindexHSCode = -1 Then
                    errlabel_text = "Ei leita välja " & HSCodeField & " tabelis " & DBTable
                    MsgBox(errlabel_text & " EditorID lõpetab töö.", MsgBoxStyle.Critical, "EditorID viga")
                    LogError(errlabel_text, "E")
                    Return Nothing
                End If
            End If
            pCursor = pTable.Search(pQueryFilter, True)
            ' The combo is cleared only after every check has passed, so an early failure leaves
            ' the previous items in place.
            Combo.Items.Clear()

            pRow = pCursor.NextRow
            While Not pRow Is Nothing

                ' Rows with a null name or code are skipped without a message.
                If Not IsDBNull(pRow.Value(NindexName)) And Not IsDBNull(pRow.Value(NindexCode)) Then

                    ' CShort throws for a code outside the Short range. That error is not a
                    ' COMException, so it leaves this function uncaught.
                    DSCode = CShort(pRow.Value(NindexCode))

                    ' Tekitame dictionary, mis hoiab ka datasource koodi ja nime
                    If DSDictionary.ContainsKey(CStr(DSCode)) Then
                        errlabel_text = "Tabelis '" & DBTable & "' on mitu kirjet koodiga " & DSCode & "!"
                        LogError(errlabel_text, "E")
                        MsgBox("Andmeallikate tabelis mitu sama koodiga kirjet! Pöördu administraatori poole vea parandamiseks. EditorID lõpetab töö.", MsgBoxStyle.Critical, "EditorID viga")
                        Return Nothing
                    End If

                    pDS = New DataSource
                    pDS.DataSourceCode = DSCode
                    ' The display name is the row name followed by the code in parentheses.
                    ' DSDictSelect and the reverse lookups depend on this exact text.
                    pDS.Name = pRow.Value(NindexName) & "(" & DSCode & ")"
                    If HSCodeField <> Nothing Then
                        ' Check if we have sane value in HeightSource field
                        If IsDBNull(pRow.Value(NindexHSCode)) Then
                            ' In one-table mode a row without a height source is left out of both
                            ' the combo and the dictionary. The cursor advances here, because
                            ' Continue While skips the advance at the loop's end.
                            pDS = Nothing
                            pRow = pCursor.NextRow
                            Continue While
                        End If
                        pDS.HeightSourceCode = CType(pRow.Value(NindexHSCode), Integer)
                    Else
                        pDS.HeightSourceCode = Nothing
                    End If

                    Combo.Items.Add(pRow.Value(NindexName) & "(" & DSCode & ")")
                    DSDictionary.Add(CStr(DSCode), pDS)
                End If
                pRow = pCursor.NextRow
            End While
            Return DSDictionary

        Catch ex As System.Runtime.InteropServices.COMException
            ' Any COM error turns the add-in off. The three listed error codes get specific
            ' messages, and any other code gets a message with the line number from the trace's
            ' first frame.
            m_pOn = False
            setM_checked(m_pOn)
            Dim st As StackTrace = New StackTrace(ex, True)
            Dim sf As StackFrame = st.GetFrame(0)
            If ex.ErrorCode = -2147216086 Then
                errlabel_text = "Ei leita vajalikke välju tabelis " & DBTable
            ElseIf ex.ErrorCode = -2147220648 Then
                errlabel_text = "Ei leita vajalikke välju tabelis " & DBTable
            ElseIf ex.ErrorCode = -2147216100 Then
                errlabel_text = "Puudub õigus lugeda tabelit/nähtusklassi '" & DBTable & "'"
            Else
                errlabel_text = "Viga protseduuri FillCombo täitmisel, rida: " & sf.GetFileLineNumber()
            End If
            LogError(errlabel_text, "E")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Looks up a field by alias first, then by name, so a configured name can match either one. It
    ''' returns -1 when both fail.
    ''' </summary>
    Private Function GetFieldIndex(ByRef inFlayer As IFeatureLayer, ByRef FieldName As String) As Object
        Dim lngIndex As Short
        Dim pFields As IFields

        pFields = inFlayer.FeatureClass.Fields
        lngIndex = pFields.FindFieldByAliasName(FieldName)
        If lngIndex = -1 Then lngIndex = pFields.FindField(FieldName)
        Return lngIndex
    End Function

    ''' <summary>
    ''' Loads the ABKontroll tests. The configuration file path must be set and the file must exist.
    ''' The classes it defines are listed in cls_tp under upper-case names, resolved against the
    ''' edit workspace, and the configured ID field name is passed to the error dialog. Any failure
    ''' shows a message and returns False, which turns ABKontroll off for the session.
    ''' </summary>
    Public Function GetABKontrollTests() As Boolean
        Try
            ' Loe TP-d abkontroll konfiguratsioonifailist

            ABKFuncs.Conf = New abkontroll.Config
            ABKFuncs.Silent = True
            If My.Settings.ABK_Conffile = "" Then
                MsgBox("ABKontrolli parameetrite fail on määramata!", MsgBoxStyle.Critical, "EditorID viga")
                Return False
            End If
            If File.Exists(My.Settings.ABK_Conffile) = False Then
                MsgBox(String.Format("ABKontrolli parameetrite faili '{0}' ei leita!", My.Settings.ABK_Conffile), MsgBoxStyle.Critical, "EditorID viga")
                Return False
            End If
            ABKFuncs.Conf.Read(My.Settings.ABK_Conffile, True)

            cls_tp = New System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, abkontroll.FeatureClass))
            For ii As Integer = 0 To ABKFuncs.Conf.FeatureClassCount - 1
                TP = ABKFuncs.Conf.FeatureClasses(ii)
                cls_tp.Add(New KeyValuePair(Of String, abkontroll.FeatureClass)(TP.FeatureClassName.ToUpper, TP))
            Next
            ABKFuncs.FindNamesInWS(m_pEditor.EditWorkspace)

            ErrDialog.SetIDFieldName(ABKFuncs.Conf.IDFieldName)

            Return True

        Catch tmpex As Exception
            Dim st As StackTrace = New StackTrace(tmpex, True)
            ' The bottom frame of the exception's trace supplies the file, method and line shown
            ' in the message.
            Dim sf As StackFrame = st.GetFrame(st.FrameCount - 1)
            Dim msg As String = String.Format("ABKontrolli konfiguratsiooni ({0}) lugemine ebaõnnestus: {1} : {2} (rida {3})", My.Settings.ABK_Conffile, sf.GetFileName(), sf.GetMethod(), sf.GetFileLineNumber())
            MsgBox(msg & vbNewLine & tmpex.Message, MsgBoxStyle.Critical, "EditorID viga")
            Return False
        End Try

    End Function
End Class
