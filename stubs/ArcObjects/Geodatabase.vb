' Stand-in for the host's object library (Geodatabase, DataSourcesGDB): a geodatabase kept in PostgreSQL through Npgsql.
' A table has an objectid serial column; one with a point, path or polygon column is a feature class of that geometry.
' An edit session is a transaction; where clauses, sub-fields and query defs go to PostgreSQL as given.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports Npgsql
Imports NpgsqlTypes

Namespace ESRI.ArcGIS.Geodatabase
    Public Class Workspace
        Implements IWorkspace, IWorkspace2, IFeatureWorkspace, IWorkspaceEdit2, IWorkspaceEditControl, IDatabaseConnectionInfo2, IDataChangesEx
        Private ReadOnly Connection As NpgsqlConnection
        Private ReadOnly Schema As String
        Private ReadOnly Remote As Boolean
        Private Transaction As NpgsqlTransaction
        ''' <summary>The editor whose session is open on this workspace, or Nothing.</summary>
        Friend EditSession As Editor.Editor
        ''' <summary>Class name, then object id, then how the row changed in the edit session.</summary>
        Private ReadOnly Changes As New Dictionary(Of String, Dictionary(Of Integer, esriDifferenceType))
        Friend Shared LastConnectionString As String
        Friend Shared ReadOnly GeometryColumns As New Dictionary(Of String, esriGeometryType) From {
            {"point", esriGeometryType.esriGeometryPoint}, {"path", esriGeometryType.esriGeometryPolyline}, {"polygon", esriGeometryType.esriGeometryPolygon}}

        ''' <summary>Opens the geodatabase in the schema that the connection string's search path gives first.</summary>
        Public Sub New(ByVal connectionString As String)
            Connection = New NpgsqlConnection(connectionString)
            Connection.Open()
            LastConnectionString = connectionString
            Remote = True
            Schema = Execute("SELECT current_schema()")
        End Sub

        ''' <summary>A new, empty workspace: a fresh schema of that name in the same database.</summary>
        Friend Sub New(ByVal connectionString As String, ByVal schemaName As String)
            Connection = New NpgsqlConnection(connectionString)
            Connection.Open()
            Schema = schemaName
            Execute($"DROP SCHEMA IF EXISTS {Quote(Schema)} CASCADE; CREATE SCHEMA {Quote(Schema)}")
        End Sub

        Friend Shared Function Quote(ByVal name As String) As String
            Return """" & name.Replace("""", """""") & """"
        End Function

        Friend Shared Function Where(ByVal filter As IQueryFilter) As String
            If filter Is Nothing OrElse String.IsNullOrWhiteSpace(filter.WhereClause) Then Return ""
            Return " WHERE " & filter.WhereClause
        End Function

        Private Function Command(ByVal sql As String, ByVal values As Object()) As NpgsqlCommand
            Dim result As New NpgsqlCommand(sql, Connection)
            For Each v In values
                result.Parameters.Add(New NpgsqlParameter With {.Value = ToDb(v)})
            Next
            Return result
        End Function

        ''' <summary>Runs SQL whose values are the parameters $1, $2, …, and gives the first column of its first row.</summary>
        Friend Function Execute(ByVal sql As String, ByVal ParamArray values As Object()) As Object
            Using c = Command(sql, values)
                Return c.ExecuteScalar()
            End Using
        End Function

        ''' <summary>Reads every row of a query into a cursor; a table's rows keep its fields.</summary>
        Friend Function Query(ByVal table As FeatureClass, ByVal sql As String, ByVal ParamArray values As Object()) As Cursor
            ' Every row is read before the cursor is returned, unlike an ArcObjects cursor, which
            ' fetches rows as NextRow asks for them.
            Using c = Command(sql, values), reader = c.ExecuteReader()
                Dim result As New Cursor(If(table Is Nothing, New Fields(reader), table.FieldSet))
                While reader.Read()
                    Dim row(reader.FieldCount - 1) As Object
                    reader.GetValues(row)
                    result.Rows.Enqueue(New Row(table, result.Fields, row.Select(AddressOf FromDb).ToArray()))
                End While
                Return result
            End Using
        End Function

        Private Shared Function FromDb(ByVal v As Object) As Object
            If TypeOf v Is NpgsqlPoint Then Return New Point(v.X, v.Y)
            Dim vertices = TryCast(v, IEnumerable(Of NpgsqlPoint))
            If vertices Is Nothing Then Return v
            Dim points = vertices.Select(Function(p) CType(New Point(p.X, p.Y), IPoint)).ToArray()
            Return If(TypeOf v Is NpgsqlPath, CType(New Polyline(points), Geometry.Geometry), New Polygon(points))
        End Function

        Private Shared Function ToDb(ByVal v As Object) As Object
            If v Is Nothing Then Return DBNull.Value
            If TypeOf v Is Point Then Return New NpgsqlPoint(v.X, v.Y)
            If Not TypeOf v Is PointList Then Return v
            Dim points = DirectCast(v, PointList).Points.Select(Function(p) New NpgsqlPoint(p.X, p.Y))
            Return If(TypeOf v Is Polygon, CObj(New NpgsqlPolygon(points)), New NpgsqlPath(points, True))
        End Function

        ''' <summary>The table or feature class of that name, looked up without regard to case where no name matches exactly; an owner may stand before it.</summary>
        Private Function Find(ByVal name As String) As FeatureClass
            Dim parts = name.Split("."c)
            Dim owner = If(parts.Length > 1, parts(parts.Length - 2), Schema)
            Dim found = Query(Nothing, "SELECT n.nspname, c.relname FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace " &
                              "WHERE c.relkind IN ('r', 'v') AND lower(n.nspname) = lower($1) AND lower(c.relname) = lower($2) ORDER BY c.relname = $2 DESC LIMIT 1", owner, parts.Last()).NextRow()
            Return If(found Is Nothing, Nothing, New FeatureClass(Me, found.Value(0), found.Value(1)))
        End Function

        Public ReadOnly Property PathName As String Implements IWorkspace.PathName
            Get
                Return Connection.DataSource & "/" & Connection.Database & "/" & Schema
            End Get
        End Property

        Public ReadOnly Property Type As esriWorkspaceType Implements IWorkspace.Type
            Get
                Return If(Remote, esriWorkspaceType.esriRemoteDatabaseWorkspace, esriWorkspaceType.esriLocalDatabaseWorkspace)
            End Get
        End Property

        Public Function IsDirectory() As Boolean Implements IWorkspace.IsDirectory
            Return False
        End Function

        Public ReadOnly Property Datasets(ByVal datasetType As esriDatasetType) As IEnumDataset Implements IWorkspace.Datasets
            Get
                Dim names = Query(Nothing, "SELECT c.relname FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace WHERE c.relkind = 'r' AND n.nspname = $1 ORDER BY 1", Schema)
                Dim result As New List(Of FeatureClass)
                Dim row = names.NextRow()
                While row IsNot Nothing
                    Dim dataset As New FeatureClass(Me, Schema, row.Value(0))
                    If dataset.Type = datasetType Then result.Add(dataset)
                    row = names.NextRow()
                End While
                Return New Enumeration(result)
            End Get
        End Property

        Public ReadOnly Property NameExists(ByVal datasetType As esriDatasetType, ByVal name As String) As Boolean Implements IWorkspace2.NameExists
            Get
                Dim dataset = Find(name)
                Return dataset IsNot Nothing AndAlso dataset.Type = datasetType
            End Get
        End Property

        Public Function OpenTable(ByVal name As String) As ITable Implements IFeatureWorkspace.OpenTable
            Dim dataset = Find(name)
            If dataset Is Nothing Then Throw New Runtime.InteropServices.COMException("No table " & name, -2147220655)
            Return dataset
        End Function

        Public Function OpenFeatureClass(ByVal name As String) As IFeatureClass Implements IFeatureWorkspace.OpenFeatureClass
            Dim dataset = Find(name)
            If dataset Is Nothing OrElse dataset.Type <> esriDatasetType.esriDTFeatureClass Then Throw New Runtime.InteropServices.COMException("No feature class " & name, -2147220655)
            Return dataset
        End Function

        Public Function CreateQueryDef() As IQueryDef Implements IFeatureWorkspace.CreateQueryDef
            Return New QueryDef(Me)
        End Function

        Public Function CreateFeatureClass(ByVal name As String, ByVal fields As IFields, ByVal clsid As UID, ByVal extClsid As UID, ByVal featureType As esriFeatureType, ByVal shapeFieldName As String, ByVal configKeyword As String) As IFeatureClass Implements IFeatureWorkspace.CreateFeatureClass
            Dim columns As New List(Of String) From {"objectid serial PRIMARY KEY"}
            For i = 0 To fields.FieldCount - 1
                Dim f = fields.Field(i)
                Select Case f.Type
                    Case esriFieldType.esriFieldTypeOID
                    Case esriFieldType.esriFieldTypeInteger : columns.Add(Quote(f.Name) & " integer")
                    Case esriFieldType.esriFieldTypeSmallInteger : columns.Add(Quote(f.Name) & " smallint")
                    Case esriFieldType.esriFieldTypeDouble : columns.Add(Quote(f.Name) & " double precision")
                    Case esriFieldType.esriFieldTypeDate : columns.Add(Quote(f.Name) & " timestamp")
                    Case esriFieldType.esriFieldTypeGeometry
                        columns.Add(Quote(f.Name) & " " & GeometryColumns.First(Function(g) g.Value = f.GeometryDef.GeometryType).Key)
                    Case Else : columns.Add(Quote(f.Name) & " text")
                End Select
            Next
            Execute($"CREATE TABLE {Quote(Schema)}.{Quote(name)} ({String.Join(", ", columns)})")
            Return OpenFeatureClass(name)
        End Function

        ''' <summary>Store events are always raised here.</summary>
        Public Sub SetStoreEventsRequired() Implements IWorkspaceEditControl.SetStoreEventsRequired
        End Sub

        Public ReadOnly Property ConnectionDBMS As esriConnectionDBMS Implements IDatabaseConnectionInfo2.ConnectionDBMS
            Get
                Return esriConnectionDBMS.esriDBMS_PostgreSQL
            End Get
        End Property

        Friend Sub StartEditing(ByVal editor As Editor.Editor)
            Transaction = Connection.BeginTransaction()
            EditSession = editor
            Changes.Clear()
        End Sub

        Friend Sub StopEditing(ByVal save As Boolean)
            If save Then Transaction.Commit() Else Transaction.Rollback()
            Transaction = Nothing
            EditSession = Nothing
        End Sub

        ''' <summary>Notes a row's change in the edit session: a row inserted and then deleted leaves no trace.</summary>
        Friend Sub Record(ByVal className As String, ByVal oid As Integer, ByVal change As esriDifferenceType)
            If EditSession Is Nothing Then Return
            If Not Changes.ContainsKey(className) Then Changes.Add(className, New Dictionary(Of Integer, esriDifferenceType))
            Dim rows = Changes(className)
            If Not rows.ContainsKey(oid) OrElse rows(oid) <> esriDifferenceType.esriDifferenceTypeInsert Then
                rows(oid) = change
            ElseIf change = esriDifferenceType.esriDifferenceTypeDeleteNoChange Then
                rows.Remove(oid)
            End If
        End Sub

        ''' <summary>
        ''' The changes type is ignored, so the changes of the whole edit session come back either
        ''' way, whereas ArcObjects can also give only those of the current edit operation.
        ''' </summary>
        Public ReadOnly Property EditDataChanges(ByVal changesType As esriEditDataChangesType) As IDataChangesEx Implements IWorkspaceEdit2.EditDataChanges
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property ModifiedClasses As IEnumBSTR Implements IDataChangesEx.ModifiedClasses
            Get
                Return New Enumeration(Changes.Where(Function(c) c.Value.Count > 0).Select(Function(c) c.Key).ToList())
            End Get
        End Property

        Public ReadOnly Property ChangedIDs(ByVal className As String, ByVal differenceType As esriDifferenceType) As IFIDSet Implements IDataChangesEx.ChangedIDs
            Get
                Dim result As New FIDSet
                If Changes.ContainsKey(className) Then
                    For Each change In Changes(className).Where(Function(c) c.Value = differenceType)
                        result.Add(change.Key)
                    Next
                End If
                Return result
            End Get
        End Property
    End Class

    Public Class FeatureClass
        Implements ITable, IFeatureClass, IDataset
        Private ReadOnly Owner As Workspace
        Private ReadOnly Reference As String
        Private ReadOnly TableName As String
        Friend ReadOnly FieldSet As Fields

        Friend Sub New(ByVal owner As Workspace, ByVal schema As String, ByVal name As String)
            Me.Owner = owner
            TableName = name
            Reference = Geodatabase.Workspace.Quote(schema) & "." & Geodatabase.Workspace.Quote(name)
            FieldSet = owner.Query(Nothing, "SELECT * FROM " & Reference & " LIMIT 0").Fields
        End Sub

        Friend ReadOnly Property Editor As Editor.Editor
            Get
                Return Owner.EditSession
            End Get
        End Property

        Public ReadOnly Property Name As String Implements IDataset.Name
            Get
                Return TableName
            End Get
        End Property

        Public ReadOnly Property AliasName As String Implements IClass.AliasName
            Get
                Return TableName
            End Get
        End Property

        Public ReadOnly Property Type As esriDatasetType Implements IDataset.Type
            Get
                Return If(FieldSet.ShapeIndex >= 0, esriDatasetType.esriDTFeatureClass, esriDatasetType.esriDTTable)
            End Get
        End Property

        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return Owner
            End Get
        End Property

        Public ReadOnly Property Fields As IFields Implements IClass.Fields
            Get
                Return FieldSet
            End Get
        End Property

        Public Function FindField(ByVal name As String) As Integer Implements IClass.FindField
            Return FieldSet.FindField(name)
        End Function

        Public ReadOnly Property HasOID As Boolean Implements IClass.HasOID
            Get
                Return FindField(OIDFieldName) >= 0
            End Get
        End Property

        Public ReadOnly Property OIDFieldName As String Implements IClass.OIDFieldName
            Get
                Return "objectid"
            End Get
        End Property

        Public ReadOnly Property ShapeFieldName As String Implements IFeatureClass.ShapeFieldName
            Get
                Return If(FieldSet.ShapeIndex >= 0, FieldSet.Field(FieldSet.ShapeIndex).Name, "")
            End Get
        End Property

        ''' <summary>PostgreSQL keeps no area or length field.</summary>
        Public ReadOnly Property AreaField As IField Implements IFeatureClass.AreaField
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property LengthField As IField Implements IFeatureClass.LengthField
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' The useBuffering flag is ignored: InsertRow writes each row at once, whereas ArcObjects
        ''' may hold buffered rows until Flush.
        ''' </summary>
        Public Function Insert(ByVal useBuffering As Boolean) As ICursor Implements ITable.Insert
            Return New Cursor(FieldSet, Me)
        End Function

        ''' <summary>A new row, written by its first Store.</summary>
        Public Function CreateRow() As IRowBuffer Implements ITable.CreateRowBuffer
            ' A new row here has no object id, and OID gives -1, until its first Store inserts it;
            ' ArcObjects' CreateFeature gives a feature its object id at once.
            Return New Row(Me, FieldSet, Enumerable.Repeat(Of Object)(DBNull.Value, FieldSet.FieldCount).ToArray())
        End Function

        Public Function CreateFeature() As IFeature Implements IFeatureClass.CreateFeature
            Return CreateRow()
        End Function

        ''' <summary>
        ''' The recycling flag is ignored: each row read is a separate object, whereas an ArcObjects
        ''' recycling cursor hands back the same row object each time.
        ''' </summary>
        Public Function Search(ByVal filter As IQueryFilter, ByVal recycling As Boolean) As ICursor Implements ITable.Search
            Return Owner.Query(Me, "SELECT * FROM " & Reference & Geodatabase.Workspace.Where(filter) & " ORDER BY objectid")
        End Function

        Public Function Update(ByVal filter As IQueryFilter, ByVal recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Update
            Return Search(filter, recycling)
        End Function

        Public Function FeatureCount(ByVal filter As IQueryFilter) As Integer Implements IFeatureClass.FeatureCount
            Return CInt(Owner.Execute("SELECT count(*) FROM " & Reference & Geodatabase.Workspace.Where(filter)))
        End Function

        ''' <summary>Inserts a new row, giving it its objectid, or updates a stored one.</summary>
        Friend Sub Write(ByVal row As Row)
            Dim columns = Enumerable.Range(0, FieldSet.FieldCount).Where(Function(i) FieldSet.Field(i).Type <> esriFieldType.esriFieldTypeOID).ToList()
            Dim names = columns.Select(Function(i) Geodatabase.Workspace.Quote(FieldSet.Field(i).Name)).ToList()
            Dim values = columns.Select(Function(i) row.Value(i)).ToList()
            If row.OID = -1 Then
                row.Value(FindField(OIDFieldName)) = Owner.Execute($"INSERT INTO {Reference} ({String.Join(", ", names)}) VALUES ({String.Join(", ", names.Select(Function(n, i) "$" & (i + 1)))}) RETURNING objectid", values.ToArray())
                Owner.Record(TableName, row.OID, esriDifferenceType.esriDifferenceTypeInsert)
            Else
                values.Add(row.OID)
                Owner.Execute($"UPDATE {Reference} SET {String.Join(", ", names.Select(Function(n, i) n & " = $" & (i + 1)))} WHERE objectid = ${values.Count}", values.ToArray())
                Owner.Record(TableName, row.OID, esriDifferenceType.esriDifferenceTypeUpdateNoChange)
            End If
        End Sub

        Friend Sub Remove(ByVal row As Row)
            Owner.Execute($"DELETE FROM {Reference} WHERE objectid = $1", row.OID)
            Owner.Record(TableName, row.OID, esriDifferenceType.esriDifferenceTypeDeleteNoChange)
        End Sub
    End Class

    ''' <summary>A row as it was read, with the values that it was read with for IRowChanges.</summary>
    Public Class Row
        Implements IFeature, IRowChanges, IFeatureChanges
        Private ReadOnly Table As FeatureClass
        Private ReadOnly FieldSet As Fields
        Friend ReadOnly Values As Object()
        Private Originals As Object()

        Friend Sub New(ByVal table As FeatureClass, ByVal fields As Fields, ByVal values As Object())
            Me.Table = table
            FieldSet = fields
            Me.Values = values
            Originals = Copy(values)
        End Sub

        Private Shared Function Copy(ByVal values As Object()) As Object()
            Return values.Select(Function(v) If(TypeOf v Is Geometry.Geometry, DirectCast(v, Geometry.Geometry).Copy(), v)).ToArray()
        End Function

        ''' <summary>A value set is kept as the field's type holds it; Nothing is a null.</summary>
        Public Property Value(ByVal index As Integer) As Object Implements IRowBuffer.Value
            Get
                Return Values(index)
            End Get
            Set(ByVal v As Object)
                If v Is Nothing OrElse IsDBNull(v) Then
                    v = DBNull.Value
                Else
                    Select Case FieldSet.Field(index).Type
                        Case esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeOID : v = CInt(v)
                        Case esriFieldType.esriFieldTypeSmallInteger : v = CShort(v)
                        Case esriFieldType.esriFieldTypeDouble : v = CDbl(v)
                        Case esriFieldType.esriFieldTypeDate : v = CDate(v)
                        Case esriFieldType.esriFieldTypeString : v = CStr(v)
                    End Select
                End If
                Values(index) = v
            End Set
        End Property

        Public ReadOnly Property Fields As IFields Implements IRowBuffer.Fields
            Get
                Return FieldSet
            End Get
        End Property

        ''' <summary>-1 until the row is first stored.</summary>
        Public ReadOnly Property OID As Integer Implements IRow.OID
            Get
                Dim v = Values(FieldSet.FindField("objectid"))
                Return If(IsDBNull(v), -1, CInt(v))
            End Get
        End Property

        ''' <summary>While its workspace is edited, the editor's OnCreateFeature or OnChangeFeature comes first, so its handlers' changes are written too.</summary>
        Public Sub Store() Implements IRow.Store
            If Table.Editor IsNot Nothing Then Table.Editor.Storing(Me, OID = -1)
            Table.Write(Me)
            Originals = Copy(Values)
        End Sub

        Public Sub Delete() Implements IRow.Delete
            If Table.Editor IsNot Nothing Then Table.Editor.Deleting(Me)
            Table.Remove(Me)
        End Sub

        Public ReadOnly Property [Class] As IObjectClass Implements IObject.Class
            Get
                Return Table
            End Get
        End Property

        Public Property Shape As IGeometry Implements IFeature.Shape
            Get
                Dim v = Values(FieldSet.ShapeIndex)
                Return If(IsDBNull(v), Nothing, v)
            End Get
            Set(ByVal v As IGeometry)
                Values(FieldSet.ShapeIndex) = If(v, CObj(DBNull.Value))
            End Set
        End Property

        Public ReadOnly Property ShapeCopy As IGeometry Implements IFeature.ShapeCopy
            Get
                Return Copy({Shape})(0)
            End Get
        End Property

        Public ReadOnly Property ValueChanged(ByVal index As Integer) As Boolean Implements IRowChanges.ValueChanged
            Get
                Return Not Equals(Originals(index), Values(index))
            End Get
        End Property

        Public ReadOnly Property OriginalValue(ByVal index As Integer) As Object Implements IRowChanges.OriginalValue
            Get
                Return Originals(index)
            End Get
        End Property

        Public ReadOnly Property ShapeChanged As Boolean Implements IFeatureChanges.ShapeChanged
            Get
                Return ValueChanged(FieldSet.ShapeIndex)
            End Get
        End Property
    End Class

    ''' <summary>The rows that a query read, or an insert cursor, which writes each row as it is inserted.</summary>
    Public Class Cursor
        Implements ICursor, IFeatureCursor
        Friend ReadOnly Rows As New Queue(Of Row)
        Friend ReadOnly Fields As Fields
        Private ReadOnly Target As FeatureClass

        Friend Sub New(ByVal fields As Fields, Optional ByVal target As FeatureClass = Nothing)
            Me.Fields = fields
            Me.Target = target
        End Sub

        Public Function NextRow() As IRow Implements ICursor.NextRow
            Return If(Rows.Count > 0, Rows.Dequeue(), Nothing)
        End Function

        Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
            Return NextRow()
        End Function

        Public Function InsertRow(ByVal buffer As IRowBuffer) As Object Implements ICursor.InsertRow
            Dim row As Row = Target.CreateRow()
            For i = 0 To Fields.FieldCount - 1
                If Fields.Field(i).Type <> esriFieldType.esriFieldTypeOID Then row.Values(i) = buffer.Value(i)
            Next
            Target.Write(row)
            Return row.OID
        End Function

        ''' <summary>
        ''' Flush does nothing, because each inserted row is already written.
        ''' </summary>
        Public Sub Flush() Implements ICursor.Flush
        End Sub
    End Class

    Public Class Fields
        Implements IFieldsEdit
        Private ReadOnly Items As New List(Of IField)

        Public Sub New()
        End Sub

        Friend Sub New(ByVal reader As NpgsqlDataReader)
            For i = 0 To reader.FieldCount - 1
                Dim dataType = reader.GetDataTypeName(i).Split("("c)(0)
                Dim f As New Field With {.Name = reader.GetName(i), .Type = esriFieldType.esriFieldTypeString}
                Select Case dataType
                    Case "integer", "bigint" : f.Type = esriFieldType.esriFieldTypeInteger
                    Case "smallint" : f.Type = esriFieldType.esriFieldTypeSmallInteger
                    Case "double precision", "real", "numeric" : f.Type = esriFieldType.esriFieldTypeDouble
                    Case "timestamp without time zone", "timestamp with time zone", "date" : f.Type = esriFieldType.esriFieldTypeDate
                    Case "point", "path", "polygon"
                        f.Type = esriFieldType.esriFieldTypeGeometry
                        f.GeometryDef = New GeometryDef With {.GeometryType = Workspace.GeometryColumns(dataType)}
                End Select
                If f.Name = "objectid" Then f.Type = esriFieldType.esriFieldTypeOID
                Items.Add(f)
            Next
        End Sub

        Public ReadOnly Property FieldCount As Integer Implements IFields.FieldCount
            Get
                Return Items.Count
            End Get
        End Property

        Public ReadOnly Property Field(ByVal index As Integer) As IField Implements IFields.Field
            Get
                Return Items(index)
            End Get
        End Property

        ''' <summary>Names are compared without regard to case; -1 when there is none. PostgreSQL keeps no aliases, so an alias is the name.</summary>
        Public Function FindField(ByVal name As String) As Integer Implements IFields.FindField, IFields.FindFieldByAliasName
            Return Items.FindIndex(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Sub AddField(ByVal f As IField) Implements IFieldsEdit.AddField
            Items.Add(f)
        End Sub

        Friend ReadOnly Property ShapeIndex As Integer
            Get
                Return Items.FindIndex(Function(f) f.Type = esriFieldType.esriFieldTypeGeometry)
            End Get
        End Property
    End Class

    Public Class Field
        Implements IFieldEdit
        Public Property Name As String Implements IField.Name
        Public Property Type As esriFieldType Implements IField.Type
        Public Property GeometryDef As IGeometryDef Implements IField.GeometryDef
    End Class

    Public Class GeometryDef
        Implements IGeometryDefEdit
        Public Property GeometryType As esriGeometryType Implements IGeometryDef.GeometryType
        Public Property SpatialReference As ISpatialReference Implements IGeometryDef.SpatialReference
    End Class

    Public Class QueryFilterClass
        Implements IQueryFilter
        Public Property SubFields As String Implements IQueryFilter.SubFields
        Public Property WhereClause As String Implements IQueryFilter.WhereClause
    End Class

    ''' <summary>SELECT SubFields FROM Tables WHERE WhereClause, as given.</summary>
    Public Class QueryDef
        Inherits QueryFilterClass
        Implements IQueryDef
        Private ReadOnly Owner As Workspace

        Friend Sub New(ByVal owner As Workspace)
            Me.Owner = owner
        End Sub

        Public Property Tables As String Implements IQueryDef.Tables

        Public Function Evaluate() As ICursor Implements IQueryDef.Evaluate
            Return Owner.Query(Nothing, "SELECT " & SubFields & " FROM " & Tables & Geodatabase.Workspace.Where(Me))
        End Function
    End Class

    Public Class FIDSet
        Implements IFIDSet2, IFIDSetOperator
        Private ReadOnly Items As New List(Of Integer)

        Public Function Count() As Integer Implements IFIDSet.Count
            Return Items.Count
        End Function

        Friend Sub Add(ByVal id As Integer)
            If Not Items.Contains(id) Then Items.Add(id)
        End Sub

        Public ReadOnly Property IDs As IEnumIDs Implements IFIDSet2.IDs
            Get
                Return New Enumeration(Items)
            End Get
        End Property

        Public Function Union(ByVal other As IFIDSet) As IFIDSet Implements IFIDSetOperator.Union
            Dim result As New FIDSet
            For Each id In Items.Concat(DirectCast(other, FIDSet).Items)
                result.Add(id)
            Next
            Return result
        End Function
    End Class

    Public Class WorkspaceName
        Implements IWorkspaceName2, IName
        Private ReadOnly ConnectionString, Schema As String

        Friend Sub New(ByVal connectionString As String, ByVal schema As String)
            Me.ConnectionString = connectionString
            Me.Schema = schema
        End Sub

        Public Function Open() As Object Implements IName.Open
            Return New Workspace(ConnectionString, Schema)
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.DataSourcesGDB
    ''' <summary>Makes a new, empty workspace: a fresh schema of that name in the database that the host opened last.</summary>
    Public Class InMemoryWorkspaceFactory
        Implements Geodatabase.IWorkspaceFactory2

        Public Function Create(ByVal parentDirectory As String, ByVal name As String, ByVal connectionProperties As Object, ByVal hWnd As Integer) As Geodatabase.IWorkspaceName Implements Geodatabase.IWorkspaceFactory2.Create
            ' The new workspace is a schema in the PostgreSQL database that was opened last, not a
            ' workspace held in memory as with ArcObjects' in-memory factory; the directory, the
            ' connection properties and the window handle are ignored.
            Return New Geodatabase.WorkspaceName(Geodatabase.Workspace.LastConnectionString, name)
        End Function
    End Class
End Namespace
