' Stand-in for the host's object library (esriSystem, ADF, ADF.BaseClasses, ADF.CATIDs): only the members that the command and its host call.
Imports System.Drawing

Namespace ESRI.ArcGIS.esriSystem
    Public Interface UID
        Property Value As Object
    End Interface

    Public Class UIDClass
        Implements UID
        Public Property Value As Object Implements UID.Value
    End Class

    Public Interface IEnumBSTR
        Function [Next]() As String
        Sub Reset()
    End Interface

    Public Interface IName
        Function Open() As Object
    End Interface

    ''' <summary>One enumerator for the host's lists of names, layers, IDs and datasets; past the end it gives Nothing, or -1 for IDs.</summary>
    Friend Class Enumeration
        Implements IEnumBSTR, Carto.IEnumLayer, Geodatabase.IEnumIDs, Geodatabase.IEnumDataset
        Private ReadOnly Items As New List(Of Object)
        Private Position As Integer

        Friend Sub New(ByVal values As Collections.IEnumerable)
            For Each value In values
                Items.Add(value)
            Next
        End Sub

        Private Function Item(ByVal pastEnd As Object) As Object
            Position += 1
            Return If(Position <= Items.Count, Items(Position - 1), pastEnd)
        End Function

        Public Function NextName() As String Implements IEnumBSTR.Next
            Return Item(Nothing)
        End Function
        Public Function NextLayer() As Carto.ILayer Implements Carto.IEnumLayer.Next
            Return Item(Nothing)
        End Function
        Public Function NextID() As Integer Implements Geodatabase.IEnumIDs.Next
            Return Item(-1)
        End Function
        Public Function NextDataset() As Geodatabase.IDataset Implements Geodatabase.IEnumDataset.Next
            Return Item(Nothing)
        End Function
        Public Sub Reset() Implements IEnumBSTR.Reset, Carto.IEnumLayer.Reset, Geodatabase.IEnumIDs.Reset, Geodatabase.IEnumDataset.Reset
            Position = 0
        End Sub
    End Class

    ''' <summary>The host runs an add-in's handlers: what one throws goes to standard error, not back to the caller.</summary>
    Friend Module Handlers
        Friend Sub Run(ByVal handler As Action)
            Try
                handler()
            Catch ex As Exception
                Console.Error.WriteLine(ex)
            End Try
        End Sub
    End Module
End Namespace

Namespace ESRI.ArcGIS.ADF
    ''' <summary>Disposes what it manages when it is disposed (there is no COM here to release).</summary>
    Public Class ComReleaser
        Implements IDisposable
        Private ReadOnly Managed As New List(Of Object)

        Public Sub ManageLifetime(ByVal o As Object)
            Managed.Add(o)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each o In Managed.OfType(Of IDisposable)()
                o.Dispose()
            Next
            Managed.Clear()
        End Sub
    End Class
End Namespace

Namespace ESRI.ArcGIS.ADF.CATIDs
    ''' <summary>The host's category of map commands: the registry keys of the classes registered in it.</summary>
    Public Class MxCommands
        Public Shared ReadOnly Keys As New List(Of String)

        Public Shared Sub Register(ByVal regKey As String)
            If Not Keys.Contains(regKey) Then Keys.Add(regKey)
        End Sub

        Public Shared Sub Unregister(ByVal regKey As String)
            Keys.Remove(regKey)
        End Sub
    End Class
End Namespace

Namespace ESRI.ArcGIS.ADF.BaseClasses
    ''' <summary>A toolbar command: the host reads these members to draw its button and calls OnCreate, then OnClick.</summary>
    Public MustInherit Class BaseCommand
        Protected m_category, m_caption, m_message, m_toolTip, m_name As String
        Protected m_enabled, m_checked As Boolean
        Protected m_bitmap As Bitmap

        Public ReadOnly Property Caption As String
            Get
                Return m_caption
            End Get
        End Property
        Public ReadOnly Property Tooltip As String
            Get
                Return m_toolTip
            End Get
        End Property
        Public ReadOnly Property Enabled As Boolean
            Get
                Return m_enabled
            End Get
        End Property
        Public ReadOnly Property Checked As Boolean
            Get
                Return m_checked
            End Get
        End Property
        Public ReadOnly Property Bitmap As Bitmap
            Get
                Return m_bitmap
            End Get
        End Property

        Public Sub UpdateBitmap(ByVal bitmap As Bitmap)
            m_bitmap = bitmap
        End Sub

        Public MustOverride Sub OnCreate(ByVal hook As Object)

        Public Overridable Sub OnClick()
        End Sub
    End Class
End Namespace
