' The example host: it does the desktop host's part for the command, over the stand-in of the host's library.
' It registers and creates the command, then reads commands from standard input, one a line (see the README).
Imports System.Configuration
Imports System.Globalization
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Module Host
    Private ReadOnly TheApplication As New ESRI.ArcGIS.Framework.Application
    Private TheWorkspace As Workspace
    Private Command As clsEditorID
    ''' <summary>
    ''' Lines of standard input, filled by the reader thread and drained by the loop in Main;
    ''' CompleteAdding at the end of input makes IsCompleted true once the queue is empty, which
    ''' ends that loop.
    ''' </summary>
    Private ReadOnly Input As New Collections.Concurrent.BlockingCollection(Of String)

    <STAThread>
    Sub Main()
        clsEditorID.RegisterFunction(GetType(clsEditorID))
        Console.WriteLine("registered " & String.Join(", ", MxCommands.Keys))
        ' The Workspace app setting is handed to the workspace as its connection string, and the
        ' start and stop commands later edit this same workspace.
        TheWorkspace = New Workspace(ConfigurationManager.AppSettings("Workspace"))
        ' The document must be open before OnCreate, which takes the application's document and
        ' its focus map to join their events.
        Document.Open(TheWorkspace)
        Command = New clsEditorID()
        Command.OnCreate(TheApplication)
        Console.WriteLine(Status())
        ' Standard input is read on a second thread; each line runs here, and the command's dialogs stay open and
        ' working between lines, as in the host.
        Dim reader As New Threading.Thread(AddressOf ReadInput) With {.IsBackground = True}
        reader.Start()
        Dim line As String = Nothing
        While Not Input.IsCompleted
            ' Pumping window messages between lines keeps the command's forms responsive; the 20
            ' ms wait on the queue keeps this loop from blocking them, and a wait that gets no
            ' line just loops again.
            Application.DoEvents()
            If Not Input.TryTake(line, 20) Then Continue While
            If line.Trim() = "quit" Then Exit While
            Dim words = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Try
                ' An error from one command line, such as a missing argument or an unknown class,
                ' is printed, and the loop goes on with the next line.
                If words.Length > 0 Then Console.WriteLine(Run(words))
            Catch ex As Exception
                Console.WriteLine("error: " & ex.Message)
            End Try
        End While
    End Sub

    Private Sub ReadInput()
        Dim line = Console.ReadLine()
        While line IsNot Nothing
            Input.Add(line)
            line = Console.ReadLine()
        End While
        Input.CompleteAdding()
    End Sub

    Private ReadOnly Property Document As MxDocument
        Get
            Return TheApplication.Document
        End Get
    End Property

    Private Function Status() As String
        Return $"{Command.Caption}: enabled {Command.Enabled}, checked {Command.Checked}"
    End Function

    Private Function Run(ByVal words As String()) As String
        Select Case words(0)
            Case "start"
                TheApplication.Editor.StartEditing(TheWorkspace)
                Return "editing; " & Status()
            Case "stop"
                ' Only the word save commits the session; any other second word discards it.
                TheApplication.Editor.StopEditing(words(1) = "save")
                Return If(words(1) = "save", "saved; ", "discarded; ") & Status()
            Case "click"
                ' The host greys the button out and calls nothing while the command is disabled.
                If Not Command.Enabled Then Return "the command is disabled"
                Command.OnClick()
                Return "clicked"
            Case "create"
                Dim fc = TheWorkspace.OpenFeatureClass(words(1))
                Dim feature = fc.CreateFeature()
                ' Words without an equals sign are x,y vertices, read with a dot as the decimal
                ' point; for example, create roads 0,0 10,5 name=A gives two points and leaves
                ' name=A for Store.
                Dim points = words.Skip(2).Where(Function(w) Not w.Contains("=")).Select(Function(w) w.Split(","c)).Select(Function(xy) CType(New Point(Number(xy(0)), Number(xy(1))), IPoint)).ToArray()
                ' The shape field's geometry type picks the shape: a point class takes only the
                ' first vertex, a polyline class takes all of them, and every other type gets a
                ' polygon.
                Select Case fc.Fields.Field(fc.FindField(fc.ShapeFieldName)).GeometryDef.GeometryType
                    Case esriGeometryType.esriGeometryPoint : feature.Shape = points(0)
                    Case esriGeometryType.esriGeometryPolyline : feature.Shape = New Polyline(points)
                    Case Else : feature.Shape = New Polygon(points)
                End Select
                Return Store(feature, words.Skip(2), "created ")
            Case "set"
                Return Store(Feature(words(1), words(2)), words.Skip(3), "stored ")
            Case "move"
                Dim f = Feature(words(1), words(2))
                Dim shape = f.ShapeCopy
                Dim points = TryCast(shape, IPointCollection)
                ' A point has no point collection, so it is wrapped as the one vertex; for move
                ' roads 3 1.5 -2, each vertex of feature 3 shifts by 1.5 in x and by -2 in y.
                Dim vertices As IEnumerable(Of IPoint) = If(points Is Nothing, {CType(shape, IPoint)}, Enumerable.Range(0, points.PointCount).Select(Function(i) points.Point(i)))
                For Each v In vertices
                    v.X += Number(words(3))
                    v.Y += Number(words(4))
                Next
                ' The changed copy is set back as the shape, so the row sees its shape as changed
                ' against the values it was read with.
                f.Shape = shape
                Return Store(f, {}, "moved ")
            Case "delete"
                Feature(words(1), words(2)).Delete()
                Return "deleted " & words(2)
            Case "addlayer"
                Document.FocusMap.AddLayer(New FeatureLayer With {.FeatureClass = TheWorkspace.OpenFeatureClass(words(1)), .Name = words(1)})
                Return "added " & words(1)
            Case "new"
                Document.Create()
                Return "new document"
            Case "open"
                Document.Open(TheWorkspace)
                Return "opened"
            Case "close"
                Document.Close()
                Return "closed"
            Case "show"
                Return String.Join(Environment.NewLine, Rows(TheWorkspace.OpenTable(words(1)), Nothing).Select(AddressOf Describe))
            Case "layers"
                Dim map = Document.FocusMap
                Return String.Join(Environment.NewLine, Enumerable.Range(0, map.LayerCount).Select(Function(i) CType(map.Layer(i), IFeatureLayer)).Select(Function(l) $"{l.Name}: {l.FeatureClass.FeatureCount(Nothing)} features"))
            Case "status"
                Return Status()
        End Select
        Return "unknown command " & words(0)
    End Function

    Private Function Number(ByVal text As String) As Double
        Return Double.Parse(text, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Sets the field=value words (an empty value is a null), stores the feature and tells its object id.</summary>
    Private Function Store(ByVal feature As IFeature, ByVal words As IEnumerable(Of String), ByVal done As String) As String
        ' The split keeps at most two parts, so a value may itself contain an equals sign:
        ' note=a=b sets note to a=b.
        For Each pair In words.Where(Function(w) w.Contains("=")).Select(Function(w) w.Split({"="c}, 2))
            feature.Value(feature.Fields.FindField(pair(0))) = If(pair(1) = "", Nothing, pair(1))
        Next
        feature.Store()
        ' For a new feature, the object id is known only after Store, which inserts it.
        Return done & feature.OID
    End Function

    Private Function Feature(ByVal className As String, ByVal oid As String) As IFeature
        ' CInt lets the where clause take only a number; Single throws when no row has that object
        ' id, or when more than one does.
        Return Rows(TheWorkspace.OpenTable(className), New QueryFilterClass With {.WhereClause = "objectid = " & CInt(oid)}).Single()
    End Function

    Private Iterator Function Rows(ByVal table As ITable, ByVal filter As IQueryFilter) As IEnumerable(Of IRow)
        Dim cursor = table.Search(filter, False)
        Dim row = cursor.NextRow()
        While row IsNot Nothing
            Yield row
            row = cursor.NextRow()
        End While
    End Function

    Private Function Describe(ByVal row As IRow) As String
        ' Nulls print as null and dates in a fixed format; every other value prints through its
        ' ToString.
        Return String.Join("; ", Enumerable.Range(0, row.Fields.FieldCount).Select(Function(i) row.Fields.Field(i).Name & "=" & If(IsDBNull(row.Value(i)), "null", If(TypeOf row.Value(i) Is Date, CDate(row.Value(i)).ToString("yyyy-MM-dd HH:mm:ss"), CStr(row.Value(i).ToString())))))
    End Function
End Module
