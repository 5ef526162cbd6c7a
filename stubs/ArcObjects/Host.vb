' Stand-in for the host's object library (Framework, ArcMapUI, Carto, Editor): the desktop host's application, document,
' map and editor, enough for the command's code to run. Nothing is drawn: there is no renderer.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Framework
    Public Interface IApplication
        ReadOnly Property Document As IMxDocument
        Function FindExtensionByCLSID(ByVal extensionCLSID As UID) As Object
    End Interface

    ''' <summary>The host's application: one document and the editor extension.</summary>
    Public Class Application
        Implements IApplication
        Private ReadOnly TheDocument As New MxDocument
        Public ReadOnly Editor As New Editor.Editor(TheDocument)

        Public ReadOnly Property Document As IMxDocument Implements IApplication.Document
            Get
                Return TheDocument
            End Get
        End Property

        ''' <summary>The editor for the UID "esriEditor.Editor"; no other extension is loaded.</summary>
        Public Function FindExtensionByCLSID(ByVal extensionCLSID As UID) As Object Implements IApplication.FindExtensionByCLSID
            ' Only the exact text "esriEditor.Editor" finds the editor; the host also resolves the
            ' editor's CLSID given as a GUID string, which gives Nothing here.
            Return If(CStr(extensionCLSID.Value) = "esriEditor.Editor", Editor, Nothing)
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.ArcMapUI
    Public Interface IMxDocument
        ReadOnly Property FocusMap As IMap
        ReadOnly Property ActiveView As IActiveView
    End Interface

    Public Interface IDocumentEvents_Event
        Event NewDocument()
        Event OpenDocument()
        Event CloseDocument()
    End Interface

    Public Class MxDocument
        Implements IMxDocument, IDocumentEvents_Event
        Private ReadOnly TheMap As New Map
        Public Event NewDocument() Implements IDocumentEvents_Event.NewDocument
        Public Event OpenDocument() Implements IDocumentEvents_Event.OpenDocument
        Public Event CloseDocument() Implements IDocumentEvents_Event.CloseDocument

        Public ReadOnly Property FocusMap As IMap Implements IMxDocument.FocusMap
            Get
                Return TheMap
            End Get
        End Property

        Public ReadOnly Property ActiveView As IActiveView Implements IMxDocument.ActiveView
            Get
                Return TheMap
            End Get
        End Property

        ''' <summary>A new, empty document.</summary>
        Public Sub Create()
            TheMap.Layers.Clear()
            Handlers.Run(Sub() RaiseEvent NewDocument())
        End Sub

        ''' <summary>A document over a workspace: its map has one layer for each feature class, named after the class.</summary>
        Public Sub Open(ByVal workspace As IWorkspace)
            TheMap.Layers.Clear()
            Dim classes = workspace.Datasets(esriDatasetType.esriDTFeatureClass)
            Dim dataset = classes.Next()
            While dataset IsNot Nothing
                TheMap.Layers.Add(New FeatureLayer With {.FeatureClass = dataset, .Name = dataset.Name})
                dataset = classes.Next()
            End While
            Handlers.Run(Sub() RaiseEvent OpenDocument())
        End Sub

        Public Sub Close()
            Handlers.Run(Sub() RaiseEvent CloseDocument())
            TheMap.Layers.Clear()
        End Sub
    End Class
End Namespace

Namespace ESRI.ArcGIS.Carto
    Public Enum esriSelectionResultEnum
        esriSelectionResultNew = 0
    End Enum

    Public Enum esriViewDrawPhase
        esriViewGeoSelection = 4
    End Enum

    Public Interface ILayer
        Property Name As String
    End Interface

    Public Interface IFeatureLayer
        Inherits ILayer
        Property FeatureClass As IFeatureClass
        Property Selectable As Boolean
    End Interface

    Public Interface IFeatureSelection
        Sub SelectFeatures(ByVal filter As IQueryFilter, ByVal method As esriSelectionResultEnum, ByVal justOne As Boolean)
    End Interface

    Public Interface IEnumLayer
        Function [Next]() As ILayer
        Sub Reset()
    End Interface

    Public Interface IMap
        ReadOnly Property LayerCount As Integer
        ReadOnly Property Layer(ByVal index As Integer) As ILayer
        ReadOnly Property Layers(ByVal uid As UID, ByVal recursive As Boolean) As IEnumLayer
        Sub AddLayer(ByVal layer As ILayer)
        Sub DeleteLayer(ByVal layer As ILayer)
    End Interface

    Public Interface IActiveView
        Sub Refresh()
        Sub PartialRefresh(ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As Object)
    End Interface

    Public Interface IActiveViewEvents_Event
        Event ItemAdded(ByVal Item As Object)
    End Interface

    Public Class FeatureLayer
        Implements IFeatureLayer, IFeatureSelection
        Public Property Name As String Implements ILayer.Name
        Public Property FeatureClass As IFeatureClass Implements IFeatureLayer.FeatureClass
        Public Property Selectable As Boolean = True Implements IFeatureLayer.Selectable
        ''' <summary>The object ids of the selected features.</summary>
        Public ReadOnly SelectedIDs As New List(Of Integer)

        ''' <summary>
        ''' The justOne flag is ignored here, so every matching row is selected, whereas the host
        ''' then selects at most one feature; any method other than new adds to the existing
        ''' selection.
        ''' </summary>
        Public Sub SelectFeatures(ByVal filter As IQueryFilter, ByVal method As esriSelectionResultEnum, ByVal justOne As Boolean) Implements IFeatureSelection.SelectFeatures
            If method = esriSelectionResultEnum.esriSelectionResultNew Then SelectedIDs.Clear()
            Dim rows = CType(FeatureClass, ITable).Search(filter, False)
            Dim row = rows.NextRow()
            While row IsNot Nothing
                If Not SelectedIDs.Contains(row.OID) Then SelectedIDs.Add(row.OID)
                row = rows.NextRow()
            End While
        End Sub
    End Class

    Public Class FeatureLayerClass
        Inherits FeatureLayer
    End Class

    Public Class Map
        Implements IMap, IActiveView, IActiveViewEvents_Event
        Friend ReadOnly Layers As New List(Of ILayer)
        Public Event ItemAdded(ByVal Item As Object) Implements IActiveViewEvents_Event.ItemAdded

        Public ReadOnly Property LayerCount As Integer Implements IMap.LayerCount
            Get
                Return Layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal index As Integer) As ILayer Implements IMap.Layer
            Get
                Return Layers(index)
            End Get
        End Property

        ''' <summary>There are no group layers, so every layer is at the top.</summary>
        Public ReadOnly Property AllLayers(ByVal uid As UID, ByVal recursive As Boolean) As IEnumLayer Implements IMap.Layers
            Get
                ' The uid and recursive arguments are ignored and every layer comes back; the host
                ' returns only the layers that implement the interface the UID names.
                Return New Enumeration(Layers.ToList())
            End Get
        End Property

        Public Sub AddLayer(ByVal layer As ILayer) Implements IMap.AddLayer
            Layers.Add(layer)
            Handlers.Run(Sub() RaiseEvent ItemAdded(layer))
        End Sub

        Public Sub DeleteLayer(ByVal layer As ILayer) Implements IMap.DeleteLayer
            Layers.Remove(layer)
        End Sub

        ''' <summary>
        ''' Empty here, so nothing is redrawn; in the host this redraws the whole view.
        ''' </summary>
        Public Sub Refresh() Implements IActiveView.Refresh
        End Sub

        ''' <summary>
        ''' Empty here as well; in the host this redraws the given phase of the view.
        ''' </summary>
        Public Sub PartialRefresh(ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As Object) Implements IActiveView.PartialRefresh
        End Sub
    End Class
End Namespace

Namespace ESRI.ArcGIS.Editor
    Public Enum esriEditState
        esriStateNotEditing = 0
        esriStateEditing = 1
    End Enum

    Public Interface IEditor
        ReadOnly Property EditWorkspace As IWorkspace
        ReadOnly Property EditState As esriEditState
        Sub StartEditing(ByVal workspace As IWorkspace)
        Sub StopEditing(ByVal saveChanges As Boolean)
    End Interface

    Public Interface IEditLayers
        Function IsEditable(ByVal layer As IFeatureLayer) As Boolean
    End Interface

    Public Interface IEditEvents_Event
        Event OnStartEditing()
        Event OnStopEditing(ByVal save As Boolean)
        Event OnCreateFeature(ByVal obj As IObject)
        Event OnChangeFeature(ByVal obj As IObject)
        Event OnDeleteFeature(ByVal obj As IObject)
    End Interface

    Public Interface IEditEvents2_Event
        Event BeforeStopEditing(ByVal save As Boolean)
    End Interface

    ''' <summary>The editor: an edit session on one workspace. As in the host, only the layers of that workspace that are in the map when editing starts are editable.</summary>
    Public Class Editor
        Implements IEditor, IEditLayers, IEditEvents_Event, IEditEvents2_Event
        Private ReadOnly Document As IMxDocument
        Private ReadOnly Editable As New List(Of ILayer)
        Private Session As Workspace
        Public Event OnStartEditing() Implements IEditEvents_Event.OnStartEditing
        Public Event OnStopEditing(ByVal save As Boolean) Implements IEditEvents_Event.OnStopEditing
        Public Event OnCreateFeature(ByVal obj As IObject) Implements IEditEvents_Event.OnCreateFeature
        Public Event OnChangeFeature(ByVal obj As IObject) Implements IEditEvents_Event.OnChangeFeature
        Public Event OnDeleteFeature(ByVal obj As IObject) Implements IEditEvents_Event.OnDeleteFeature
        Public Event BeforeStopEditing(ByVal save As Boolean) Implements IEditEvents2_Event.BeforeStopEditing

        Friend Sub New(ByVal document As IMxDocument)
            Me.Document = document
        End Sub

        Public ReadOnly Property EditWorkspace As IWorkspace Implements IEditor.EditWorkspace
            Get
                Return Session
            End Get
        End Property

        Public ReadOnly Property EditState As esriEditState Implements IEditor.EditState
            Get
                Return If(Session Is Nothing, esriEditState.esriStateNotEditing, esriEditState.esriStateEditing)
            End Get
        End Property

        Public Sub StartEditing(ByVal workspace As IWorkspace) Implements IEditor.StartEditing
            Session = workspace
            Session.StartEditing(Me)
            Editable.Clear()
            Editable.AddRange(CType(Document.FocusMap, Map).Layers.Where(Function(l) TypeOf l Is IFeatureLayer AndAlso CType(CType(l, IFeatureLayer).FeatureClass, IDataset).Workspace Is workspace))
            Handlers.Run(Sub() RaiseEvent OnStartEditing())
        End Sub

        ''' <summary>BeforeStopEditing comes while the edits can still be read; then they are committed or rolled back.</summary>
        Public Sub StopEditing(ByVal saveChanges As Boolean) Implements IEditor.StopEditing
            Handlers.Run(Sub() RaiseEvent BeforeStopEditing(saveChanges))
            Session.StopEditing(saveChanges)
            Session = Nothing
            Handlers.Run(Sub() RaiseEvent OnStopEditing(saveChanges))
        End Sub

        Public Function IsEditable(ByVal layer As IFeatureLayer) As Boolean Implements IEditLayers.IsEditable
            Return Session IsNot Nothing AndAlso Editable.Contains(layer)
        End Function

        Friend Sub Storing(ByVal obj As IObject, ByVal created As Boolean)
            If created Then
                Handlers.Run(Sub() RaiseEvent OnCreateFeature(obj))
            Else
                Handlers.Run(Sub() RaiseEvent OnChangeFeature(obj))
            End If
        End Sub

        Friend Sub Deleting(ByVal obj As IObject)
            Handlers.Run(Sub() RaiseEvent OnDeleteFeature(obj))
        End Sub
    End Class
End Namespace
