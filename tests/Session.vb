Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports Npgsql

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One test's host, as the example host joins the command: the stand-in application over the example geodatabase
''' loaded afresh, the command created and given it through OnCreate. User settings and the log are kept in a folder
''' of the tests' own, and each message box shown is answered, its text kept in Messages.
''' </summary>
Public Class Session
    Implements IDisposable
    Public Shared ReadOnly ConnectionString As String = If(Environment.GetEnvironmentVariable("EDITORID_DB"), "Host=127.0.0.1;Username=editorid;Password=editorid;Database=editorid")
    Public Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "editorid-tests")
    Public Shared ReadOnly Example As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "example")
    Public ReadOnly App As New ESRI.ArcGIS.Framework.Application
    Public ReadOnly Workspace As Workspace
    Public ReadOnly Command As clsEditorID
    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly Answerer As New Timer With {.Interval = 30}

    Shared Sub New()
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Folder)
    End Sub

    ''' <param name="sql">Run after the example geodatabase is loaded, to set the case up.</param>
    ''' <param name="log">Lines the log holds before the command is created.</param>
    Public Sub New(Optional ByVal sql As String = "", Optional ByVal log As String = Nothing)
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
        My.Settings.Reload()
        Execute(File.ReadAllText(Path.Combine(Example, "geodatabase.sql")) & sql)
        If log IsNot Nothing Then
            Directory.CreateDirectory(Path.GetDirectoryName(Utils.GetLogFileName()))
            File.WriteAllText(Utils.GetLogFileName(), log)
        End If
        AddHandler Answerer.Tick, AddressOf Answer
        Answerer.Start()
        Workspace = New Workspace(ConnectionString)
        Document.Open(Workspace)
        Command = New clsEditorID()
        Command.OnCreate(App)
    End Sub

    Public Shared Sub Execute(ByVal sql As String)
        Using connection As New NpgsqlConnection(ConnectionString), command As New NpgsqlCommand(sql, connection)
            connection.Open()
            command.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs)
        For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
            Messages.Add(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
            box.Close()
        Next
    End Sub

    Public ReadOnly Property Document As MxDocument
        Get
            Return App.Document
        End Get
    End Property

    Public Shared Sub UseQualityCheck()
        My.Settings.Use_ABKontroll = True
        My.Settings.ABK_Conffile = Path.Combine(Example, "abkontroll.conf")
    End Sub

    Public Sub Start()
        App.Editor.StartEditing(Workspace)
    End Sub

    Public Function Log() As String
        Return File.ReadAllText(Utils.GetLogFileName())
    End Function

    ''' <summary>Every row of a table or feature class, read in the edit session.</summary>
    Public Function Rows(ByVal className As String) As List(Of IFeature)
        Dim result As New List(Of IFeature)
        Dim cursor = Workspace.OpenTable(className).Search(Nothing, False)
        Dim row = cursor.NextRow()
        While row IsNot Nothing
            result.Add(row)
            row = cursor.NextRow()
        End While
        Return result
    End Function

    Public Function Feature(ByVal className As String, ByVal oid As Integer) As IFeature
        Return Rows(className).Single(Function(f) f.OID = oid)
    End Function

    ''' <summary>Creates and stores a feature with a shape and field, value pairs.</summary>
    Public Function Create(ByVal className As String, ByVal shape As IGeometry, ByVal ParamArray values As Object()) As IFeature
        Dim f = Workspace.OpenFeatureClass(className).CreateFeature()
        f.Shape = shape
        Return Store(f, values)
    End Function

    Public Shared Function Store(ByVal f As IFeature, ByVal ParamArray values As Object()) As IFeature
        For i = 0 To values.Length - 1 Step 2
            f.Value(f.Fields.FindField(values(i))) = values(i + 1)
        Next
        f.Store()
        Return f
    End Function

    Public Shared Function Field(ByVal row As IRow, ByVal name As String) As Object
        Return row.Value(row.Fields.FindField(name))
    End Function

    Public Shared Function Square(ByVal x As Double, ByVal y As Double) As Polygon
        Return New Polygon(New Point(x, y), New Point(x, y + 5), New Point(x + 5, y + 5), New Point(x + 5, y))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If App.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then App.Editor.StopEditing(False)
        Answerer.Dispose()
    End Sub
End Class
