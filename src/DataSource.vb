' Holds a data source record: a name, a data source code and a height source code, each stored and
' returned unchanged with no checks.
Imports ESRI.ArcGIS.Editor

''' <summary>
''' COM clients create this class by the ProgID given here, not by its .NET name.
''' </summary>
<System.Runtime.InteropServices.ProgId("DataSource_NET.DataSource")> _
Public Class DataSource

    Private DSName As String
    Private DSCode As Integer
    Private HSCode As Integer

    Public Property Name() As String
        Get
            Name = DSName
        End Get
        Set(ByVal value As String)
            DSName = value
        End Set
    End Property

    Public Property DataSourceCode() As Integer
        Get
            DataSourceCode = DSCode
        End Get
        Set(ByVal value As Integer)
            DSCode = value
        End Set
    End Property

    Public Property HeightSourceCode() As Integer
        Get
            HeightSourceCode = HSCode
        End Get
        Set(ByVal value As Integer)
            HSCode = value
        End Set
    End Property

End Class
