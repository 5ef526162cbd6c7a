''' <summary>
''' Keeps the names, table positions and, for updater and creator, the lengths of eight bookkeeping
''' fields: updater, update time, creator, creation time, ID, HS, DS and GeomDS. Each index setter
''' stores its value and also adds it to a keyed collection, so FieldIndex can find a position by
''' key. SetFields fills a fixed array with the eight lowercase field names that Fields hands out.
''' Call SetFields before reading Fields, and set each index property once before asking FieldIndex
''' for its key.
''' </summary>
<System.Runtime.InteropServices.ProgId("clsFieldInfo_NET.clsFieldInfo")>
Public Class clsFieldInfo

	Private m_pUpdaterFieldName As String
	Private m_pUpdaterFieldIndex As Integer
	Private m_pUpdaterFieldLength As Integer

	Private m_pUpdateTimeFieldName As String
	Private m_pUpdateTimeFieldIndex As Integer

	Private m_pCreatorFieldName As String
	Private m_pCreatorFieldIndex As Integer
	Private m_pCreatorFieldLength As Integer

	Private m_pCreationTimeFieldName As String
	Private m_pCreationTimeFieldIndex As Integer

	Private m_pIDFieldName As String
	Private m_pIDFieldIndex As Integer

	Private m_pHSFieldName As String
	Private m_pHSFieldIndex As Integer

	Private m_pDSFieldName As String
	Private m_pDSFieldIndex As Integer

	Private m_pGeomDSFieldName As String
	Private m_pGeomDSFieldIndex As Integer

	Private FeatureNameStr As String  'Lagnavn

	''' <summary>
	''' Each index setter adds its value under its own fixed key, so the order of the entries
	''' follows the order in which the setters ran.
	''' </summary>
	Dim FieldIndexes As New Microsoft.VisualBasic.Collection 'Holds the index of the field within the table
	''' <summary>
	''' Upper bound 7 gives eight slots, 0 to 7, and each slot is Nothing until SetFields runs.
	''' </summary>
	Dim FieldNames(7) As String   ' For å holde alle felt

	Public ReadOnly Property Fields()
		Get
			' Callers get this same array, not a copy, and changes a caller makes to the result
			' show up in FieldNames.
			Fields = FieldNames
		End Get
	End Property

	Public ReadOnly Property FieldIndex(ByVal FieldName As String)
		Get
			' Lookup by key in a Visual Basic Collection ignores case, so the lowercase names from
			' SetFields also work: FieldIndex("geomds") returns the value given to
			' GeomDSFieldIndex. A key that no setter has added raises an error. The result is
			' typed Object because the property declares no type.
			FieldIndex = FieldIndexes(FieldName)
		End Get
	End Property

	Public Property FeatureName() As String
		Get
			FeatureName = FeatureNameStr
		End Get
		Set(ByVal Value As String)
			FeatureNameStr = Value
		End Set
	End Property

	Public Property UpdaterFieldName() As String
		Get
			UpdaterFieldName = m_pUpdaterFieldName
		End Get
		Set(ByVal Value As String)
			m_pUpdaterFieldName = Value
		End Set
	End Property

	' Boken Custom_ArcGIS_Solutions_and_Extensions har ikke med linje : FieldIndexes.Add(Value, "Updater")
	Public Property UpdaterFieldIndex() As Integer
		Get
			UpdaterFieldIndex = m_pUpdaterFieldIndex
		End Get
		Set(ByVal Value As Integer)
			m_pUpdaterFieldIndex = Value
			' Legger til på slutten.
			FieldIndexes.Add(Value, "Updater")
		End Set
	End Property

	''' <summary>
	''' The length is only stored here. It is not added to FieldIndexes.
	''' </summary>
	Public Property UpdaterFieldLength() As Integer
		Get
			UpdaterFieldLength = m_pUpdaterFieldLength
		End Get
		Set(ByVal Value As Integer)
			m_pUpdaterFieldLength = Value
		End Set
	End Property

	Public Property UpdateTimeFieldName() As String
		Get
			UpdateTimeFieldName = m_pUpdateTimeFieldName
		End Get
		Set(ByVal Value As String)
			m_pUpdateTimeFieldName = Value
		End Set
	End Property

	Public Property UpdateTimeFieldIndex() As Integer
		Get
			UpdateTimeFieldIndex = m_pUpdateTimeFieldIndex
		End Get
		Set(ByVal Value As Integer)
			m_pUpdateTimeFieldIndex = Value
			' The key "UpdateTime" matches FieldNames(7), "updatetime", because the key lookup
			' ignores case.
			FieldIndexes.Add(Value, "UpdateTime")
		End Set
	End Property


	Public Property CreatorFieldName() As String
		Get
			CreatorFieldName = m_pCreatorFieldName
		End Get
		Set(ByVal Value As String)
			m_pCreatorFieldName = Value
		End Set
	End Property

	Public Property CreatorFieldIndex() As Integer
		Get
			CreatorFieldIndex = m_pCreatorFieldIndex
		End Get
		Set(ByVal Value As Integer)
			m_pCreatorFieldIndex = Value
			FieldIndexes.Add(Value, "Creator")
		End Set
	End Property

	Public Property CreatorFieldLength() As Integer
		Get
			CreatorFieldLength = m_pCreatorFieldLength
		End Get
		Set(ByVal Value As Integer)
			m_pCreatorFieldLength = Value
		End Set
	End Property


	Public Property CreationTimeFieldName() As String
		Get
			CreationTimeFieldName = m_pCreationTimeFieldName
		End Get
		Set(ByVal Value As String)
			m_pCreationTimeFieldName = Value
		End Set
	End Property

	Public Property CreationTimeFieldIndex() As Integer
		Get
			CreationTimeFieldIndex = m_pCreationTimeFieldIndex
		End Get
		Set(ByVal Value As Integer)
			m_pCreationTimeFieldIndex = Value
			FieldIndexes.Add(Value, "CreationTime")
		End Set
	End Property


	Public Property IDFieldName() As String
		Get
			IDFieldName = m_pIDFieldName
		End Get
		Set(ByVal Value As String)
			m_pIDFieldName = Value
		End Set
	End Property

	Public Property IDFieldIndex() As Integer
		Get
			IDFieldIndex = m_pIDFieldIndex
		End Get
		Set(ByVal Value As Integer)
			m_pIDFieldIndex = Value
			' The key "ID" pairs with FieldNames(0), "id". As with the other index setters, only
			' the first set on an object succeeds.
			FieldIndexes.Add(Value, "ID")
		End Set
	End Property

	Public Property HSFieldName() As String
		Get
			HSFieldName = m_pHSFieldName
		End Get
		Set(ByVal Value As String)
			m_pHSFieldName = Value
		End Set
	End Property

	Public Property HSFieldIndex() As Integer
		Get
			HSFieldIndex = m_pHSFieldIndex
		End Get
		Set(ByVal Value As Integer)
			m_pHSFieldIndex = Value
			FieldIndexes.Add(Value, "HS")
		End Set
	End Property

	Public Property DSFieldName() As String
		Get
			DSFieldName = m_pDSFieldName
		End Get
		Set(ByVal Value As String)
			m_pDSFieldName = Value
		End Set
	End Property

	Public Property DSFieldIndex() As Integer
		Get
			DSFieldIndex = m_pDSFieldIndex
		End Get
		Set(ByVal Value As Integer)
			m_pDSFieldIndex = Value
			FieldIndexes.Add(Value, "DS")
		End Set
	End Property

	Public Property GeomDSFieldName() As String
		Get
			GeomDSFieldName = m_pGeomDSFieldName
		End Get
		Set(ByVal Value As String)
			m_pGeomDSFieldName = Value
		End Set
	End Property

	Public Property GeomDSFieldIndex() As Integer
		Get
			GeomDSFieldIndex = m_pGeomDSFieldIndex
		End Get
		Set(ByVal Value As Integer)
			m_pGeomDSFieldIndex = Value
			FieldIndexes.Add(Value, "GeomDS")
		End Set
	End Property

	Public Sub SetFields()

		' The array order here differs from the order of the properties in the class. FieldIndex
		' lookups do not depend on it, since they go by key. Calling SetFields again just writes
		' the same eight values.
		FieldNames(0) = "id"
		FieldNames(1) = "hs"
		FieldNames(2) = "ds"
		FieldNames(3) = "geomds"
		FieldNames(4) = "creator"
		FieldNames(5) = "creationtime"
		FieldNames(6) = "updater"
		FieldNames(7) = "updatetime"

	End Sub

End Class
