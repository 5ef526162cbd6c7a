' Stand-in for the host's object library (Geodatabase): the interfaces and enums that the command and its host name.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase
    Public Enum esriDatasetType
        esriDTFeatureClass = 5
        esriDTTable = 10
    End Enum

    Public Enum esriFieldType
        esriFieldTypeSmallInteger = 0
        esriFieldTypeInteger = 1
        esriFieldTypeDouble = 3
        esriFieldTypeString = 4
        esriFieldTypeDate = 5
        esriFieldTypeOID = 6
        esriFieldTypeGeometry = 7
        esriFieldTypeGlobalID = 11
    End Enum

    Public Enum esriWorkspaceType
        esriLocalDatabaseWorkspace = 1
        esriRemoteDatabaseWorkspace = 2
    End Enum

    Public Enum esriConnectionDBMS
        esriDBMS_Oracle = 1
        esriDBMS_PostgreSQL = 5
    End Enum

    Public Enum esriEditDataChangesType
        esriEditDataChangesWithinSession = 0
    End Enum

    Public Enum esriDifferenceType
        esriDifferenceTypeInsert = 0
        esriDifferenceTypeDeleteNoChange = 1
        esriDifferenceTypeUpdateNoChange = 2
    End Enum

    Public Enum esriFeatureType
        esriFTSimple = 1
    End Enum

    Public Interface IWorkspace
        ReadOnly Property PathName As String
        ReadOnly Property Type As esriWorkspaceType
        Function IsDirectory() As Boolean
        ReadOnly Property Datasets(ByVal datasetType As esriDatasetType) As IEnumDataset
    End Interface

    Public Interface IWorkspace2
        ReadOnly Property NameExists(ByVal datasetType As esriDatasetType, ByVal name As String) As Boolean
    End Interface

    Public Interface IFeatureWorkspace
        Function OpenTable(ByVal name As String) As ITable
        Function OpenFeatureClass(ByVal name As String) As IFeatureClass
        Function CreateQueryDef() As IQueryDef
        Function CreateFeatureClass(ByVal name As String, ByVal fields As IFields, ByVal clsid As UID, ByVal extClsid As UID, ByVal featureType As esriFeatureType, ByVal shapeFieldName As String, ByVal configKeyword As String) As IFeatureClass
    End Interface

    Public Interface IWorkspaceEdit2
        ReadOnly Property EditDataChanges(ByVal changesType As esriEditDataChangesType) As IDataChangesEx
    End Interface

    Public Interface IWorkspaceEditControl
        Sub SetStoreEventsRequired()
    End Interface

    Public Interface IDatabaseConnectionInfo2
        ReadOnly Property ConnectionDBMS As esriConnectionDBMS
    End Interface

    Public Interface IDataChangesEx
        ReadOnly Property ModifiedClasses As IEnumBSTR
        ReadOnly Property ChangedIDs(ByVal className As String, ByVal differenceType As esriDifferenceType) As IFIDSet
    End Interface

    Public Interface IFIDSet
        Function Count() As Integer
    End Interface

    Public Interface IFIDSet2
        Inherits IFIDSet
        ReadOnly Property IDs As IEnumIDs
    End Interface

    Public Interface IFIDSetOperator
        Function Union(ByVal other As IFIDSet) As IFIDSet
    End Interface

    Public Interface IEnumIDs
        Function [Next]() As Integer
        Sub Reset()
    End Interface

    Public Interface IEnumDataset
        Function [Next]() As IDataset
        Sub Reset()
    End Interface

    Public Interface IDataset
        ReadOnly Property Name As String
        ReadOnly Property Type As esriDatasetType
        ReadOnly Property Workspace As IWorkspace
    End Interface

    Public Interface IClass
        ReadOnly Property Fields As IFields
        Function FindField(ByVal name As String) As Integer
        ReadOnly Property HasOID As Boolean
        ReadOnly Property OIDFieldName As String
        ReadOnly Property AliasName As String
    End Interface

    Public Interface IObjectClass
        Inherits IClass
    End Interface

    Public Interface ITable
        Inherits IClass
        Function Insert(ByVal useBuffering As Boolean) As ICursor
        Function CreateRowBuffer() As IRowBuffer
        Function Search(ByVal filter As IQueryFilter, ByVal recycling As Boolean) As ICursor
    End Interface

    Public Interface IFeatureClass
        Inherits IObjectClass
        ReadOnly Property ShapeFieldName As String
        ReadOnly Property AreaField As IField
        ReadOnly Property LengthField As IField
        Function CreateFeature() As IFeature
        Function Update(ByVal filter As IQueryFilter, ByVal recycling As Boolean) As IFeatureCursor
        Function FeatureCount(ByVal filter As IQueryFilter) As Integer
    End Interface

    Public Interface ICursor
        Function NextRow() As IRow
        Function InsertRow(ByVal buffer As IRowBuffer) As Object
        Sub Flush()
    End Interface

    Public Interface IFeatureCursor
        Function NextFeature() As IFeature
    End Interface

    Public Interface IRowBuffer
        Property Value(ByVal index As Integer) As Object
        ReadOnly Property Fields As IFields
    End Interface

    Public Interface IRow
        Inherits IRowBuffer
        ReadOnly Property OID As Integer
        Sub Store()
        Sub Delete()
    End Interface

    Public Interface IObject
        Inherits IRow
        ReadOnly Property [Class] As IObjectClass
    End Interface

    Public Interface IFeature
        Inherits IObject
        Property Shape As IGeometry
        ReadOnly Property ShapeCopy As IGeometry
    End Interface

    Public Interface IRowChanges
        ReadOnly Property ValueChanged(ByVal index As Integer) As Boolean
        ReadOnly Property OriginalValue(ByVal index As Integer) As Object
    End Interface

    Public Interface IFeatureChanges
        ReadOnly Property ShapeChanged As Boolean
    End Interface

    Public Interface IFields
        ReadOnly Property FieldCount As Integer
        ReadOnly Property Field(ByVal index As Integer) As IField
        Function FindField(ByVal name As String) As Integer
        Function FindFieldByAliasName(ByVal name As String) As Integer
    End Interface

    Public Interface IFieldsEdit
        Inherits IFields
        Sub AddField(ByVal field As IField)
    End Interface

    Public Interface IField
        ''' <summary>
        ''' Name, Type and GeometryDef can be set through IField here; in the library IField is
        ''' read-only, and these are set through IFieldEdit as Name_2, Type_2 and GeometryDef_2.
        ''' </summary>
        Property Name As String
        Property Type As esriFieldType
        Property GeometryDef As IGeometryDef
    End Interface

    Public Interface IFieldEdit
        Inherits IField
    End Interface

    Public Interface IGeometryDef
        ''' <summary>
        ''' Both can be set through IGeometryDef here; in the library they are read-only, and
        ''' IGeometryDefEdit sets them as GeometryType_2 and SpatialReference_2.
        ''' </summary>
        Property GeometryType As esriGeometryType
        Property SpatialReference As ISpatialReference
    End Interface

    Public Interface IGeometryDefEdit
        Inherits IGeometryDef
    End Interface

    Public Interface IQueryFilter
        Property SubFields As String
        Property WhereClause As String
    End Interface

    Public Interface IQueryDef
        Inherits IQueryFilter
        Property Tables As String
        Function Evaluate() As ICursor
    End Interface

    Public Interface IWorkspaceName
    End Interface

    Public Interface IWorkspaceName2
        Inherits IWorkspaceName
    End Interface

    Public Interface IWorkspaceFactory2
        Function Create(ByVal parentDirectory As String, ByVal name As String, ByVal connectionProperties As Object, ByVal hWnd As Integer) As IWorkspaceName
    End Interface
End Namespace
