' Stand-in for the maker's quality-check library (abkontroll), written from its callers alone.
' Its configuration is a plain text file of its own: a line IDFieldName=<field>, and lines <class>.<field>=<test>[,<test>]
' (the last dot splits class from field; # starts a comment). The tests: notnull and dupvertex.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace abkontroll
    Public Class ABException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>One check of a field's value: notnull, that it has one; dupvertex, that no two consecutive vertices of a line or polygon are equal.</summary>
    Public Class Test
        Public Shared ReadOnly Names As String() = {"notnull", "dupvertex"}
        Public ReadOnly Name As String

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        ''' <summary>True when the value passes; a repeated vertex is added to the error locations.</summary>
        Friend Function Passes(ByVal value As Object, ByVal locations As List(Of IPoint)) As Boolean
            If Name = "notnull" Then Return Not (value Is Nothing OrElse IsDBNull(value))
            Dim vertices = TryCast(value, IPointCollection)
            If vertices IsNot Nothing Then
                For i = 1 To vertices.PointCount - 1
                    Dim p = vertices.Point(i), before = vertices.Point(i - 1)
                    If p.X = before.X AndAlso p.Y = before.Y Then locations.Add(New Point(p.X, p.Y))
                Next
            End If
            Return locations.Count = 0
        End Function
    End Class

    Public Class Field
        Public ReadOnly FieldName As String
        Public ReadOnly Tests As New List(Of Test)

        Public Sub New(ByVal name As String)
            FieldName = name
        End Sub
    End Class

    Public Class FeatureClass
        Public ReadOnly FeatureClassName As String
        Public ReadOnly Fields As New List(Of Field)

        Public Sub New(ByVal name As String)
            FeatureClassName = name
        End Sub
    End Class

    Public Class TestError
        Public ID As Object
        Public ObjClassName As String
        Public FieldName As String
        Public Test As String
        Public ObjectRef As IFeature
        Public ErrorLocations As New List(Of IPoint)
    End Class

    Public Class Config
        Public IDFieldName As String
        Public ReadOnly FeatureClasses As New List(Of FeatureClass)

        Public ReadOnly Property FeatureClassCount As Integer
            Get
                Return FeatureClasses.Count
            End Get
        End Property

        ''' <summary>With strict set, an unknown test or a malformed line raises ABException naming the line; else such a line is passed over.</summary>
        Public Sub Read(ByVal path As String, ByVal strict As Boolean)
            For Each entry In IO.File.ReadAllLines(path)
                Dim line = entry.Split("#"c)(0).Trim()
                If line = "" Then Continue For
                Dim sides = line.Split("="c)
                Dim dot = sides(0).LastIndexOf("."c)
                If sides.Length = 2 AndAlso sides(0).Trim() = "IDFieldName" Then
                    IDFieldName = sides(1).Trim()
                ElseIf sides.Length = 2 AndAlso dot > 0 AndAlso sides(1).Split(","c).All(Function(t) Test.Names.Contains(t.Trim())) Then
                    Dim className = sides(0).Substring(0, dot).Trim(), fieldName = sides(0).Substring(dot + 1).Trim()
                    Dim fc = FeatureClasses.Find(Function(c) c.FeatureClassName = className)
                    If fc Is Nothing Then
                        fc = New FeatureClass(className)
                        FeatureClasses.Add(fc)
                    End If
                    Dim f = fc.Fields.Find(Function(c) c.FieldName = fieldName)
                    If f Is Nothing Then
                        f = New Field(fieldName)
                        fc.Fields.Add(f)
                    End If
                    f.Tests.AddRange(sides(1).Split(","c).Select(Function(t) New Test(t.Trim())))
                ElseIf strict Then
                    Throw New ABException("Vigane rida: " & entry)
                End If
            Next
        End Sub
    End Class

    Public NotInheritable Class ABKFuncs
        Public Shared Conf As Config
        ''' <summary>The callers show their own messages; nothing here shows any.</summary>
        Public Shared Silent As Boolean

        ''' <summary>Raises ABException naming the first configured class that the workspace lacks.</summary>
        Public Shared Sub FindNamesInWS(ByVal workspace As IWorkspace)
            For Each fc In Conf.FeatureClasses
                If Not CType(workspace, IWorkspace2).NameExists(esriDatasetType.esriDTFeatureClass, fc.FeatureClassName) AndAlso
                   Not CType(workspace, IWorkspace2).NameExists(esriDatasetType.esriDTTable, fc.FeatureClassName) Then
                    Throw New ABException("Ei leita nähtusklassi " & fc.FeatureClassName)
                End If
            Next
        End Sub

        ''' <summary>Runs the class's tests on the rows that the filter selects: a TestError for each test that a row fails.</summary>
        Public Shared Function ProcessFeatureClass(ByVal workspace As IFeatureWorkspace, ByVal fc As FeatureClass, ByVal filter As IQueryFilter, ByVal progress As Object) As List(Of TestError)
            Dim table = workspace.OpenTable(fc.FeatureClassName)
            Dim idIndex = table.FindField(Conf.IDFieldName)
            For Each f In fc.Fields
                If table.FindField(f.FieldName) = -1 Then Throw New ABException("Nähtusklassil " & fc.FeatureClassName & " puudub atribuut " & f.FieldName)
            Next
            Dim result As New List(Of TestError)
            Dim rows = table.Search(filter, False)
            Dim row = rows.NextRow()
            While row IsNot Nothing
                For Each f In fc.Fields
                    For Each t In f.Tests
                        Dim locations As New List(Of IPoint)
                        If Not t.Passes(row.Value(table.FindField(f.FieldName)), locations) Then
                            result.Add(New TestError With {.ID = row.Value(idIndex), .ObjClassName = fc.FeatureClassName, .FieldName = f.FieldName, .Test = t.Name, .ObjectRef = row, .ErrorLocations = locations})
                        End If
                    Next
                Next
                row = rows.NextRow()
            End While
            Return result
        End Function
    End Class
End Namespace
