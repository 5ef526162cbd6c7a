' Helper routines for an ArcMap editor extension, centred on RunABKontroll. RunABKontroll walks
' the classes changed in the current edit session and collects the inserted and updated object IDs
' of each one. For every configured entry in clsEditorID.cls_tp that matches a class, it runs
' ABKontroll.ABKFuncs.ProcessFeatureClass and gathers the returned TestError lists per class name.
' It then copies the error geometries into four in-memory feature classes, using
' CreateInMemoryFeatureClass, CreateFeature and AddLayerToMap, and fills the ErrForm list view.
' AB_WS holds the in-memory workspace across runs, and failures are written by LogError to the
' per-user file named by GetLogFileName, which ClearLogFile later prunes.
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI

Imports System.Text

Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic
Imports ESRI.ArcGIS.Editor
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Security.Principal
Imports System.DirectoryServices.AccountManagement
Imports System.Environment
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesGDB

Module Utils
    ''' <summary>
    ''' Values passed as nameFormat to GetUserNameEx; in this module only NameDisplay is used.
    ''' </summary>
    Public Enum EXTENDED_NAME_FORMAT As Integer
        NameUnknown = 0
        NameFullyQualifiedDN = 1
        NameSamCompatible = 2
        NameDisplay = 3
        NameUniqueId = 6
        NameCanonical = 7
        NameUserPrincipal = 8
        NameCanonicalEx = 9
        NameServicePrincipal = 10
        NameDnsDomain = 12
    End Enum

    ''' <summary>
    ''' The body is empty because DllImport supplies the implementation. userNameSize carries the
    ''' buffer capacity in and the written length out, and a nonzero return means success.
    ''' </summary>
    <DllImport("secur32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Function GetUserNameEx(ByVal nameFormat As Integer, ByVal userName As StringBuilder, ByRef userNameSize As Integer) As Integer
    End Function
    ''' <summary>
    ''' In-memory workspace holding the four error classes. It is created on the first RunABKontroll
    ''' and kept, so later runs reuse and empty the same classes instead of making new ones.
    ''' </summary>
    Private AB_WS As IWorkspace = Nothing

    ''' <summary>
    ''' Any nonzero value gives True, so both 1 and -1 map to True; the ByRef argument is only read.
    ''' </summary>
    Public Function IntToBool(ByRef InInt As Short) As Boolean
        If (InInt = 0) Then
            IntToBool = False
        Else
            IntToBool = True
        End If

    End Function

    ''' <summary>
    ''' True maps to 1, not to -1 as CInt(True) would give, so the pair round-trips with IntToBool.
    ''' </summary>
    Public Function BoolToInt(ByRef InBool As Boolean) As Short
        If (InBool = False) Then
            BoolToInt = 0
        Else
            BoolToInt = 1
        End If
    End Function

    ''' <summary>
    ''' Expects a Dictionary(Of String, Object) whose every value is a DataSource, otherwise the
    ''' casts throw. It returns the key of the first entry whose Name equals ItemName.ToString(), or
    ''' a boxed Integer -1 when none does, so callers receive either a String or -1.
    ''' </summary>
    Public Function FindDictIndex(ByRef DictionaryName As Object, ByRef ItemName As Object) As Object
        'J2quitab Dictionary liikmeid 
        Dim pDict As Dictionary(Of String, Object) = CType(DictionaryName, Dictionary(Of String, Object))
        Dim pDS As DataSource
        For Each KVpair As KeyValuePair(Of String, Object) In pDict
            pDS = CType(KVpair.Value, DataSource)
            If (pDS.Name = ItemName.ToString) Then
                Return KVpair.Key
            End If
        Next
        Return -1 'nii ei ole initsialiseeritud
    End Function

    ''' <summary>
    ''' Strips leading and trailing characters with code 32 or less, then cuts at the first inner
    ''' NUL. For example, tab &amp; " ab" &amp; Chr(0) &amp; "c " becomes "ab" &amp; Chr(0) &amp;
    ''' "c", and then "ab". A Nothing argument throws at .Length.
    ''' </summary>
    Public Function TrimComplete2(ByVal sValue As String) As String
        'Trims a string and replaces Control characters (Codes < 32 ) by nothing
        'instring is the String, 
        Dim sChar As String
        Dim lLen As Integer
        Dim NulPos As Short = 0
        TrimComplete2 = sValue
        sChar = ""
        lLen = sValue.Length
        If lLen > 0 Then
            ' The loop leaves lLen at the 1-based position of the first character above 32. If
            ' there is none, it runs out at Length + 1, and the next test returns "". For example,
            ' "  " leaves lLen = 3.
            For lLen = 1 To sValue.Length
                sChar = Mid(TrimComplete2, lLen, 1)
                If Asc(sChar) > 32 Then
                    Exit For
                End If
            Next
            If lLen > sValue.Length Then
                TrimComplete2 = ""
                Exit Function
            End If
            ' Keeps everything from that position onward; "  ab " with lLen 3 gives "ab ".
            TrimComplete2 = Mid(TrimComplete2, lLen)
            lLen = TrimComplete2.Length
            If lLen > 0 Then
                ' The backward scan always stops at 1 or more, because the string now starts with
                ' a character above 32.
                For lLen = TrimComplete2.Length To 1 Step -1
                    sChar = TrimComplete2.Substring(lLen - 1, 1)
                    If Asc(sChar) > 32 Then
                        Exit For
                    End If
                Next
            End If
            TrimComplete2 = Left(TrimComplete2, lLen)
            ' IndexOf is 0-based, so Left(..., NulPos) keeps exactly the characters before the
            ' NUL. A NUL at either end was already trimmed, so only an inner one is found here.
            NulPos = TrimComplete2.IndexOf(Convert.ToChar(0))
            If NulPos >= 0 Then
                TrimComplete2 = Left(TrimComplete2, NulPos)
            End If
        End If
        Return TrimComplete2
    End Function

    ''' <summary>
    ''' Does the same end trimming as TrimComplete2, but leaves inner NUL characters in place: " a"
    ''' &amp; Chr(0) &amp; "b" &amp; vbTab gives "a" &amp; Chr(0) &amp; "b". The result is returned
    ''' through the function name.
    ''' </summary>
    Public Function TrimComplete(ByVal sValue As String) As String
        'Trims a string and replaces Control characters (Codes < 32 ) by nothing
        'instring is the String, 
        Dim sChar As String
        Dim lLen As Long
        TrimComplete = sValue
        sChar = ""
        lLen = sValue.Length
        If lLen > 0 Then
            For lLen = 1 To sValue.Length
                sChar = Mid(TrimComplete, lLen, 1)
                If Asc(sChar) > 32 Then
                    Exit For
                End If
            Next
            If lLen > sValue.Length Then
                TrimComplete = ""
                Exit Function
            End If
            TrimComplete = Mid(TrimComplete, lLen)
            lLen = TrimComplete.Length
            If lLen > 0 Then
                For lLen = TrimComplete.Length To 1 Step -1
                    sChar = Mid(TrimComplete, lLen, 1)
                    If Asc(sChar) > 32 Then
                        Exit For
                    End If
                Next
            End If
            TrimComplete = Left(TrimComplete, lLen)
        End If
    End Function

    ''' <summary>
    ''' Picks the first name that is available, in this order: the principal's Name when the UPN
    ''' lookup succeeds, then the display name from GetUserNameEx, then Environment.UserName, and
    ''' finally the WindowsIdentity name.
    ''' </summary>
    Public Function GetUserName() As String

        Dim oUserID As String
        Dim oSysUserID As String
        Dim oDomainUserID As String = Nothing
        Dim nNameBuffer As New System.Text.StringBuilder(1024)
        Dim nSize As Integer = nNameBuffer.Capacity

        Try
            ' Any exception leaves oUserID as Nothing, so the fallbacks below are tried instead of
            ' the call failing.
            oUserID = UserPrincipal.Current.UserPrincipalName
        Catch ex As Exception
            oUserID = Nothing
        End Try

        oSysUserID = System.Environment.UserName

        'Get display name
        If GetUserNameEx(EXTENDED_NAME_FORMAT.NameDisplay, nNameBuffer, nSize) Then
            ' Read only when the API call reports success; nSize was updated by the call.
            oDomainUserID = nNameBuffer.ToString()
        End If

        'Determine how we got user name
        If oUserID = Nothing Then
            If Not oDomainUserID Is Nothing Then
                GetUserName = oDomainUserID
            Else
                If oSysUserID = Nothing Then
                    GetUserName = WindowsIdentity.GetCurrent().Name 'not 100% fail safe
                Else
                    GetUserName = Environment.UserName
                End If
            End If
        Else
            ' Returns the principal's Name, not the UPN read above; the UPN only decides which
            ' branch is taken.
            GetUserName = UserPrincipal.Current.Name
        End If
    End Function

    ''' <summary>
    ''' Returns 32 lowercase hex digits; "x2" pads each byte, so 10 becomes "0a". Encoding.ASCII
    ''' replaces characters outside ASCII with "?" before hashing, so such strings can give equal
    ''' hashes.
    ''' </summary>
    Public Function makeMD5Hash(ByVal strToHash As String) As String
        Dim md5Obj As New MD5CryptoServiceProvider()
        Dim bytesToHash() As Byte

        bytesToHash = System.Text.Encoding.ASCII.GetBytes(strToHash)
        bytesToHash = md5Obj.ComputeHash(bytesToHash)

        Dim strResult As String = ""
        For Each b As Byte In bytesToHash
            strResult += b.ToString("x2")
        Next

        makeMD5Hash = strResult

    End Function

    ''' <summary>
    ''' Returns True when the names are equal ignoring case, or when Name1 ends with "." followed by
    ''' Name2. For "OWNER.ROADS" and "roads", Pos1 = 11 - 5 = 6, and index 5 holds ".", so the
    ''' result is True. For "XROADS", Pos1 = 1 and index 0 is "X", so the result is False.
    ''' </summary>
    Private Function CompareFCNames(ByVal Name1 As String, ByVal Name2 As String) As Boolean
        If Name1.Equals(Name2, StringComparison.CurrentCultureIgnoreCase) Then
            Return True
        Else

            If Name1.EndsWith(Name2, StringComparison.CurrentCultureIgnoreCase) Then
                Dim Pos1 As Integer = Name1.Length - Name2.Length
                ' Pos1 is 0 only for equal lengths, which the first test already handled; the
                ' check also keeps Substring away from index -1.
                If Pos1 > 0 Then
                    If Name1.Substring(Pos1 - 1, 1) = "." Then
                        Return True
                    End If
                End If
            End If
            Return False
        End If
    End Function
    ''' <summary>
    ''' Returns every entry whose key matches mcls in either direction, so "ROADS" matches the key
    ''' "OWNER.ROADS" and the other way round. The list may hold several entries, or none.
    ''' </summary>
    Function ContainsFC(ByVal clsTP As List(Of KeyValuePair(Of String, ABKontroll.FeatureClass)), ByVal mcls As String) As List(Of KeyValuePair(Of String, ABKontroll.FeatureClass))
        Dim TPDic As New List(Of KeyValuePair(Of String, ABKontroll.FeatureClass))
        Dim pClassKVP As KeyValuePair(Of String, ABKontroll.FeatureClass)
        For Each pClassKVP In clsTP
            If (CompareFCNames(mcls, pClassKVP.Key) Or CompareFCNames(pClassKVP.Key, mcls)) Then
                TPDic.Add(pClassKVP)
            End If
        Next

        Return TPDic
    End Function
    ''' <summary>
    ''' Checks the rows inserted or updated in the current edit session and reports the errors
    ''' found. SelectErrors turns on the map selection of erroneous features and the message shown
    ''' when nothing is found. ErrorDialog is shown only when at least one error row was added. Any
    ''' exception is caught at the end, logged, and shown together with the class name being
    ''' processed.
    ''' </summary>
    Sub RunABKontroll(ByVal SelectErrors As Boolean, ByRef EdIDeditor As IEditor, ByVal ErrorDialog As ErrForm)
        Dim pClassName As String = ""
        Dim pFClass As IFeatureClass
        Dim blnFeedback As Boolean
        Dim pTable As ITable = Nothing
        Dim pOidField As String = ""
        Try

            blnFeedback = False

            ' Both variables hold the same edit workspace: one interface is used for the session's
            ' change tracking, the other for opening classes.
            Dim wsEdit As IWorkspaceEdit2 = EdIDeditor.EditWorkspace
            Dim pEditWorkspace As IFeatureWorkspace = EdIDeditor.EditWorkspace
            Dim pMxDoc As IMxDocument = clsEditorID.m_pMxDoc
            ' WithinSession limits the changes to those made since editing started.
            Dim pDataChanges As ESRI.ArcGIS.Geodatabase.IDataChangesEx = wsEdit.EditDataChanges(esriEditDataChangesType.esriEditDataChangesWithinSession)

            ' Next returns Nothing after the last name, which ends the While loop.
            Dim pEnumBstr As IEnumBSTR = pDataChanges.ModifiedClasses
            Dim pLayer As IFeatureLayer = Nothing

            Dim pListError As List(Of ABKontroll.TestError)
            Dim pTestErrors As Dictionary(Of String, List(Of ABKontroll.TestError))
            pTestErrors = New Dictionary(Of String, List(Of ABKontroll.TestError))

            'muuta empty Dictionary

            pClassName = pEnumBstr.Next
            While (Not pClassName Is Nothing)
                ' Contains skips every class whose name includes the setting's text, not only an
                ' exact match. The enumerator must be advanced before Continue, or the loop would
                ' test the same name forever.
                If pClassName.Contains(My.Settings.Del_Table) Then
                    'skip delete stats class
                    pClassName = pEnumBstr.Next
                    Continue While 'init while loop
                End If

                ' Reset for each class, so a table opened for a previous class doesn't mark this
                ' one as a table.
                pTable = Nothing
                Try
                    ' A name that is not a feature class throws here, and the Catch reopens it as
                    ' a plain table. If OpenTable also fails, the outer Catch ends the whole run.
                    pFClass = pEditWorkspace.OpenFeatureClass(pClassName)
                    pOidField = pFClass.OIDFieldName
                Catch
                    ' år pFClass muutuja valimiseks ja kui tegemist on Table'ga (nt EHITISE_KS), siis: 
                    pTable = pEditWorkspace.OpenTable(pClassName)
                    pOidField = pTable.OIDFieldName
                End Try
                'get layer from map if we need to select
                If SelectErrors Then
                    ' Matches the layer name to the full class name ignoring case. The recursive
                    ' Layers call also searches inside group layers, and the first match wins.
                    pLayer = Nothing 'no layer until one of the class's name is found
                    Dim en As IEnumLayer
                    en = pMxDoc.FocusMap.Layers(Nothing, True)
                    Dim l As ILayer 'ESRI Layer
                    l = en.Next
                    While (Not l Is Nothing)
                        If l.Name.ToUpper = pClassName.ToUpper Then
                            pLayer = l 'use it
                            Exit While
                        End If
                        l = en.Next
                    End While
                End If


                Dim pUpdateFIDs As IFIDSet2
                Dim pEnumFIDs As IEnumIDs
                Dim pInsertFIDs As IFIDSet2
                Dim ID As Integer
                ' Only updated and inserted IDs are requested, so deleted rows are never checked.
                pUpdateFIDs = pDataChanges.ChangedIDs(pClassName, esriDifferenceType.esriDifferenceTypeUpdateNoChange)
                pInsertFIDs = pDataChanges.ChangedIDs(pClassName, esriDifferenceType.esriDifferenceTypeInsert)

                Dim pFsetOp As IFIDSetOperator
                pFsetOp = pUpdateFIDs
                Dim pAllFIDs As IFIDSet2
                ' The union holds each ID once, even when a row was both inserted and updated.
                pAllFIDs = pFsetOp.Union(pInsertFIDs) 'cause the MAGIC!

                ' A count of zero falls to Case Else, and the class is skipped.
                Select Case pAllFIDs.Count()
                    Case Is > 0
                        Dim pWhereClause As String = " IN ("

                        pEnumFIDs = pAllFIDs.IDs
                        ID = pEnumFIDs.Next
                        ' IEnumIDs.Next returns -1 when exhausted.
                        While ID <> -1
                            pWhereClause = pWhereClause & CType(ID, String) & ","
                            ID = pEnumFIDs.Next
                        End While

                        ' IDs 5 and 9 give " IN (5,9,". Trim(",") drops only the trailing comma,
                        ' because the string starts with a space, giving OIDfield & " IN (5,9)".
                        pWhereClause = pOidField & pWhereClause.Trim(",") & ")"


                        Dim Entry As KeyValuePair(Of String, ABKontroll.FeatureClass)

                        ' One changed class can match several configured entries. Each runs with
                        ' the same filter, and their errors are appended under the same class
                        ' name.
                        Dim pValuedFCList As List(Of KeyValuePair(Of String, ABKontroll.FeatureClass)) = ContainsFC(clsEditorID.cls_tp, pClassName)
                        For Each Entry In pValuedFCList
                            ' The shared field is overwritten for each entry, so after the loop it
                            ' holds the last matched entry.
                            clsEditorID.TP = Entry.Value

                            Dim pQ As IQueryFilter = New QueryFilterClass
                            pQ.WhereClause = pWhereClause
                            Try
                                ' An ABException shows its message and moves on to the next entry,
                                ' keeping the errors gathered so far.
                                pListError = ABKontroll.ABKFuncs.ProcessFeatureClass(pEditWorkspace, clsEditorID.TP, pQ, Nothing)
                            Catch oErr As abkontroll.ABException
                                Dim msg As String = "ABKontrolli viga:" & vbCrLf & oErr.Message
                                MsgBox(msg, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "EditorID viga")
                                Continue For
                            End Try

                            If pListError IsNot Nothing Then
                                ' The first list for a class is stored as it is, and later lists
                                ' are appended to that same list object.
                                If pTestErrors.ContainsKey(pClassName) Then
                                    pTestErrors(pClassName).AddRange(pListError)
                                Else
                                    'must initialize list
                                    pTestErrors(pClassName) = pListError
                                End If
                            Else
                                ' A Nothing result leaves the whole sub here: the in-memory layers
                                ' and the dialog are not updated for this run.
                                MsgBox(String.Format("Viga ABKontrolli rakendamisel nähtusklassil {0}", pClassName), MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "EditorID viga")
                                Return
                            End If

                            If pListError.Count > 0 Then
                                Dim pQFilter = New QueryFilterClass
                                Dim pWhere As String = " IN ("
                                For Each pe As ABKontroll.TestError In pListError
                                    pWhere = pWhere & pe.id & ","
                                Next
                                ' The error IDs are matched on the configured ID field, not on the
                                ' OID field. IDs 12 and 40 give IDFieldName & " IN (12,40)", with
                                ' the values unquoted.
                                pWhere = abkontroll.ABKFuncs.conf.IDFieldName & pWhere.Trim(",") & ")"
                                pQFilter.WhereClause = pWhere
                                ' A non-Nothing pTable means the class opened only as a table, so
                                ' there is no layer to select in; nor is there for a class whose
                                ' name no layer in the map has.
                                If SelectErrors And pTable Is Nothing And pLayer IsNot Nothing Then 'skip selections for belonging tables
                                    'select new error features
                                    Dim pLyrFeatSel As IFeatureSelection
                                    pLyrFeatSel = pLayer
                                    ' esriSelectionResultNew replaces the layer's selection, so
                                    ' when several entries match one class, only the last entry's
                                    ' errors stay selected.
                                    pLyrFeatSel.SelectFeatures(pQFilter, ESRI.ArcGIS.Carto.esriSelectionResultEnum.esriSelectionResultNew, False)
                                    ' Redraws only the selection phase, not the whole map.
                                    pMxDoc.ActiveView.PartialRefresh(ESRI.ArcGIS.Carto.esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
                                End If
                            End If

                        Next

                    Case Else
                        'do nothing

                End Select

                pClassName = pEnumBstr.Next
            End While

            ' The same array is reused for every row; each ListViewItem builds its subitems from
            ' the values it holds at construction. Index 4 is never filled.
            Dim errorRow(0 To 4) As String

            'create Memory layers
            Dim InMemErr_P As IFeatureClass
            Dim InMemErr_VP As IFeatureClass
            Dim InMemErr_J As IFeatureClass
            Dim InMemErr_A As IFeatureClass

            If AB_WS Is Nothing Then
                Dim pWorkspaceFactory As IWorkspaceFactory2
                pWorkspaceFactory = New InMemoryWorkspaceFactory

                ' The in-memory workspace takes no path, only the name given here.
                Dim pworkspaceName As IWorkspaceName2 = pWorkspaceFactory.Create("", "ABVead", Nothing, 0)
                'get a name object that refers to the actual workspace from the workspace name
                Dim pName As IName = DirectCast(pworkspaceName, IName)
                'open the workspace and return the actual workspace
                AB_WS = pName.Open()

                'create InMem workspace, once
            End If
            ' Each call either empties the existing class of that name or creates it, so the
            ' previous run's error features are removed even when no errors are found now.
            InMemErr_P = CreateInMemoryFeatureClass(AB_WS, "ABvead_p", "point")
            InMemErr_VP = CreateInMemoryFeatureClass(AB_WS, "ABvead_vp", "point")
            InMemErr_J = CreateInMemoryFeatureClass(AB_WS, "ABvead_j", "line")
            InMemErr_A = CreateInMemoryFeatureClass(AB_WS, "ABvead_a", "polygon")

            ' Cleared first, so the dialog lists only this run's errors.
            ErrorDialog.TestErrors.Items.Clear()

            Dim pObj As ABKontroll.TestError
            For Each pItem As KeyValuePair(Of String, List(Of ABKontroll.TestError)) In pTestErrors
                pListError = pItem.Value
                'sort by objectID
                pListError.Sort(Function(x As ABKontroll.TestError, y As ABKontroll.TestError) x.ID.CompareTo(y.ID))
                For Each pObj In pListError
                    ' With this setting off, no features are written to the memory classes, but
                    ' the list rows below are still added.
                    If My.Settings.Use_ABKontrollLayers Then

                        'set ZAware to false to prevent insert envelopes for points...later verts... should match with FC
                        If pObj.ObjectRef.ShapeCopy.GeometryType = esriGeometryType.esriGeometryPolygon Then
                            Dim g As IPolygon5
                            g = pObj.ObjectRef.ShapeCopy
                            Dim az As IZAware = TryCast(g, IZAware)
                            az.ZAware = False
                            CreateFeature(InMemErr_A, g, pObj)
                        ElseIf pObj.ObjectRef.ShapeCopy.GeometryType = esriGeometryType.esriGeometryPolyline Then
                            Dim g As IPolyline6
                            g = pObj.ObjectRef.ShapeCopy
                            Dim az As IZAware = TryCast(g, IZAware)
                            az.ZAware = False
                            CreateFeature(InMemErr_J, g, pObj)
                        ElseIf pObj.ObjectRef.ShapeCopy.GeometryType = esriGeometryType.esriGeometryPoint Then
                            Dim g As IPoint
                            g = pObj.ObjectRef.ShapeCopy
                            Dim az As IZAware = TryCast(g, IZAware)
                            az.ZAware = False
                            CreateFeature(InMemErr_P, g, pObj)
                        End If
                        ' Each error location becomes its own point in the _vp class, with the
                        ' same attributes as its object.
                        If pObj.ErrorLocations.Count > 0 Then
                            'yes draw location later
                            Dim pErrorPoints As List(Of IPoint) = pObj.ErrorLocations
                            Dim pErrorPoint As IPoint
                            For Each pErrorPoint In pErrorPoints
                                'single point
                                Dim az As IZAware = TryCast(pErrorPoint, IZAware)
                                az.ZAware = False
                                CreateFeature(InMemErr_VP, pErrorPoint, pObj)
                            Next
                        End If
                    End If

                    errorRow(0) = pItem.Key
                    errorRow(1) = pObj.ID
                    errorRow(2) = pObj.FieldName

                    ' One row per error location, numbered from 1. With 3 locations, three rows
                    ' share the Tag but differ in the text and in ToolTipText, which holds the
                    ' number 1, 2 or 3.
                    If pObj.ErrorLocations.Count > 0 Then
                        'draw location later
                        Dim iPCount As Integer = pObj.ErrorLocations.Count 'numbers from 1 to n
                        For k = 1 To iPCount
                            errorRow(3) = pObj.Test & ": veapunkt " & k.ToString
                            Dim pObjErr As New ListViewItem(errorRow)
                            pObjErr.Tag = pObj
                            pObjErr.ToolTipText = CStr(k)
                            'add to ErrorDialog form listview
                            ErrorDialog.TestErrors.Items.Add(pObjErr)
                        Next
                    Else
                        errorRow(3) = pObj.Test
                        Dim pObjErr As New ListViewItem(errorRow)
                        pObjErr.Tag = pObj
                        'add to ErrorDialog form listview
                        ErrorDialog.TestErrors.Items.Add(pObjErr)
                    End If
                    ' Set as soon as any row has been added; it decides between showing and hiding
                    ' the dialog below.
                    blnFeedback = True

                Next 'pObj

            Next 'pItem

            If (ErrorDialog.TestErrors.Items.Count > 0) Then
                ErrorDialog.TestErrors.Items(0).Selected = True
            End If

            'add layers to map
            AddLayerToMap("abvead_p", InMemErr_P, pMxDoc)
            AddLayerToMap("abvead_j", InMemErr_J, pMxDoc)
            AddLayerToMap("abvead_a", InMemErr_A, pMxDoc)
            AddLayerToMap("abvead_vp", InMemErr_VP, pMxDoc)

            Dim pAV As IActiveView = clsEditorID.m_pMxDoc.FocusMap
            pAV.Refresh()
            If blnFeedback Then
                ErrorDialog.Show()
                ErrorDialog.Refresh()
            Else
                ErrorDialog.Hide()
                ' The no-errors message is shown only when SelectErrors is set; otherwise the
                ' dialog is simply hidden.
                If (SelectErrors) = True Then MsgBox("ABKontroll vigu ei leidnud!", MsgBoxStyle.OkOnly + MsgBoxStyle.Information, "EditorID")
            End If

        Catch ex As Exception
            Dim pTraceError As New StackTrace(ex, True)
            Dim pTrace As New StackTrace()
            ' Frame 0 of a StackTrace created here is RunABKontroll itself, so GetFrame(1) names
            ' the method that called it.
            Dim sTmp As String = "ERROR: " & pTrace.GetFrame(1).GetMethod.Name & " desc: " & ex.Message
            LogError(sTmp, "E")

            ' pClassName is the class being handled when the failure occurred, and is "" if it
            ' happened before the first name was read.
            MsgBox(String.Format("Viga tekkis protseduuris {0}{1} Veateade: {2}{3} Asukoht:{4}{5} Ei suuda avada nähtusklassi: {6}", pTrace.GetFrame(1).GetMethod.Name, vbCrLf, ex.Message, vbCrLf, vbCrLf, pTraceError.ToString, pClassName), MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "EditorID viga")
        End Try

    End Sub
    ''' <summary>
    ''' Frame 1 of the StackTrace created here is the method that called MyHandleError, which is the
    ''' one reported. The message also carries the exception's own stack trace with file and line
    ''' data when available.
    ''' </summary>
    Public Sub MyHandleError(ByVal Ex As Exception)
        Dim pTraceError As New StackTrace(Ex, True)
        Dim pTrace As New StackTrace
        Dim sTmp As String = "ERROR: " & pTrace.GetFrame(1).GetMethod.Name & " desc: " & Ex.Message
        LogError(sTmp, "E")

        MsgBox(String.Format("Viga tekkis protseduuris {0}{1}Veateade: {2}{3}Asukoht:{4}{5}", pTrace.GetFrame(1).GetMethod.Name, vbCrLf, Ex.Message, vbCrLf, vbCrLf, pTraceError.ToString), MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "EditorID viga")
    End Sub

    ''' <summary>
    ''' Writes a line of the form type, date, time, " - ", message. A VB Date concatenated as Today
    ''' shows only the date, and TimeOfDay shows only the time, both in the current culture.
    ''' ClearLogFile reads the date from characters 3 to 12, so it expects a ten-character short
    ''' date.
    ''' </summary>
    Public Sub LogError(ByRef Message As String, Optional ByRef MsgType As String = "E")
        ' E - error, W - warning, I - info, D - debug
        Dim LogFileName As String = GetLogFileName()
        Try
            ' append file, create if not exist
            Using recWriter As StreamWriter = New StreamWriter(File.Open(LogFileName, FileMode.Append), System.Text.Encoding.Default)
                recWriter.WriteLine(MsgType & " " & Today & " " & TimeOfDay & " - " & Message)
            End Using
        Catch ex As Exception
            ' Any write failure clears clsEditorID.m_pOn and shows a message, instead of passing
            ' the exception on.
            clsEditorID.m_pOn = False
            MsgBox("Ei saa kirjutada logifaili '" & LogFileName & "'." & vbCrLf & _
                   "ETAK EditorID lõpetab töö.", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "EditorID viga")
        End Try
    End Sub
    Friend Function GetLogFileName() As String
        ' Builds a per-user path of three nested names under the local application data folder;
        ' nothing is created here.
        Return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Quadaza", "EditorID", "editorid_etak.log")

    End Function
    ''' <summary>
    ''' Rewrites the whole log, keeping only lines dated less than 365 days ago. ReadAllLines throws
    ''' when the file does not exist, because there is no Try here.
    ''' </summary>
    Public Sub ClearLogFile()
        ' removes lines older than a year
        Dim LogFileName As String = GetLogFileName()
        Dim lines As String() = File.ReadAllLines(LogFileName, System.Text.Encoding.Default)
        Dim sLines As String = ""
        Dim t As DateTime = DateTime.Now
        ' dt starts as now, so lines at the top that have no readable date are kept.
        Dim dt As DateTime = t
        Dim lineDate As DateTime
        Dim days, expiredLines As Integer
        expiredLines = 0
        For Each line As String In lines
            ' The date is parsed in the current culture. A line whose date part does not parse, such
            ' as the second line of a message with a line break, goes with the line above it.
            If DateTime.TryParse(Mid(line, 3, 10), lineDate) Then dt = lineDate
            days = (t - dt).Days 'difference between dates in days
            If (days < 365) Then
                sLines = sLines + line + vbCrLf
            Else
                expiredLines = expiredLines + 1
            End If
        Next

        ' Overwrites the file with the kept lines, each ending in CrLf, in the same encoding used
        ' to read it.
        My.Computer.FileSystem.WriteAllText(LogFileName, sLines, False, System.Text.Encoding.Default)

        If expiredLines > 0 Then
            Dim sTmp As String = String.Format("Logifaili puhastamine: kustutatud {0} rida", expiredLines)
            ' Logged after the rewrite, so this info line survives it.
            LogError(sTmp, "I")
        End If

    End Sub

    ''' <summary>
    ''' Determines whether the specified file can be opened with read/write access.
    ''' <param name="SecondTry">Tries to create the directory elements and 
    ''' checks again for file access permission.</param>
    ''' </summary>
    Friend Function HasAccess(ByVal FullPath As String, Optional ByVal SecondTry As Boolean = False) As Boolean

        Try
            ' OpenOrCreate makes an empty file when it is missing. FileShare.None makes the open
            ' fail if another handle holds the file.
            Using fs As FileStream = System.IO.File.Open(FullPath, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
                fs.Close()
                Return True
            End Using
        Catch ex As Exception
            If SecondTry Then
                Return False
            End If
            ' On the first failure, it creates the parent folder and retries once; a second
            ' failure returns False, so the call goes at most two levels deep.
            Try
                System.IO.Directory.CreateDirectory(New IO.FileInfo(FullPath).Directory.FullName)
            Catch exDir As Exception
                Return False
            End Try
            Return HasAccess(FullPath, True)
        End Try

    End Function

    ''' <summary>
    ''' Returns the class named Name in WS, emptied of all features, when it already exists, without
    ''' checking its geometry type. Otherwise it creates the class with four string fields and a
    ''' SHAPE field of the type named by geom. A geom other than "point", "line" or "polygon" leaves
    ''' the geometry type unset.
    ''' </summary>
    Public Function CreateInMemoryFeatureClass(ByVal WS As IWorkspace, ByVal Name As String, ByVal geom As String) As IFeatureClass
        'the geodatabase
        Dim pFeatureWorkspace As IFeatureWorkspace = WS

        Dim pDataset As IDataset = Nothing
        Dim pEnumDataset As IEnumDataset = WS.Datasets(ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTFeatureClass)
        pEnumDataset.Reset()
        pDataset = pEnumDataset.Next

        While Not pDataset Is Nothing
            If pDataset.Name = Name Then
                'reuse the existing class and delete all its features
                CreateInMemoryFeatureClass = pFeatureWorkspace.OpenFeatureClass(Name)

                Using pComRel As ESRI.ArcGIS.ADF.ComReleaser = New ESRI.ArcGIS.ADF.ComReleaser
                    ' A Nothing filter makes the update cursor cover every row. ComReleaser
                    ' releases the cursor when the Using block ends.
                    Dim pUpdateCursor As IFeatureCursor = CreateInMemoryFeatureClass.Update(Nothing, False)
                    pComRel.ManageLifetime(pUpdateCursor)
                    Dim pFeature As IFeature = pUpdateCursor.NextFeature

                    While Not pFeature Is Nothing
                        pFeature.Delete()
                        pFeature = pUpdateCursor.NextFeature
                    End While
                End Using

                Exit Function
            End If
            pDataset = pEnumDataset.Next
        End While

        'create the field collection
        Dim pFields As IFields = New Fields
        Dim pFieldsEdit As IFieldsEdit = CType(pFields, IFieldsEdit)

        Dim pField As New ESRI.ArcGIS.Geodatabase.Field
        Dim pFieldEdit As IFieldEdit = pField
        With pFieldEdit
            ' This field takes its name from the same configuration value that CreateFeature and
            ' RunABKontroll's error filter use.
            .Name = abkontroll.ABKFuncs.conf.IDFieldName
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        pFieldEdit = pField
        pFieldEdit.Name = "NAHTUSKLASS"
        pFieldEdit.Type = esriFieldType.esriFieldTypeString
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        pFieldEdit = pField
        pFieldEdit.Name = "ATRIBUUT"
        pFieldEdit.Type = esriFieldType.esriFieldTypeString
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        pFieldEdit = pField
        pFieldEdit.Name = "TEST"
        pFieldEdit.Type = esriFieldType.esriFieldTypeString
        pFieldsEdit.AddField(pField)

        'create the geometry def
        Dim pGeomDef As IGeometryDef = New GeometryDef
        Dim pGeomDefEdit As IGeometryDefEdit = pGeomDef
        'set the spatial ref.
        Dim pSpatialRefEnv As New ESRI.ArcGIS.Geometry.SpatialReferenceEnvironment
        ' Built from factory code 3300, with resolution taken from the horizon and the default XY
        ' tolerance.
        Dim pSpatialReference As ISpatialReference = pSpatialRefEnv.CreateProjectedCoordinateSystem(3300)
        Dim pSpatRefResolution As ISpatialReferenceResolution = pSpatialReference
        pSpatRefResolution.ConstructFromHorizon()
        Dim pSpatRefTolerance As ISpatialReferenceTolerance = pSpatialReference
        pSpatRefTolerance.SetDefaultXYTolerance()
        pGeomDefEdit.SpatialReference = pSpatialReference
        Select Case geom
            Case "point"
                pGeomDefEdit.GeometryType = esriGeometryType.esriGeometryPoint
            Case "line"
                pGeomDefEdit.GeometryType = esriGeometryType.esriGeometryPolyline
            Case "polygon"
                pGeomDefEdit.GeometryType = esriGeometryType.esriGeometryPolygon
        End Select


        'add a geometry field, its in collection set in geomdef
        pField = New ESRI.ArcGIS.Geodatabase.Field
        pFieldEdit = pField
        With pFieldEdit
            .Name = "SHAPE"
            .Type = esriFieldType.esriFieldTypeGeometry
            .GeometryDef = pGeomDef
        End With
        pFieldsEdit.AddField(pField)
        ' The class is created as a simple feature class with no class IDs and " " as its
        ' configuration keyword.
        Dim pFC As IFeatureClass = pFeatureWorkspace.CreateFeatureClass(Name, pFields, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", " ")
        Return pFC
    End Function


    ''' <summary>
    ''' Adds one stored feature that carries the error's ID, class name, field name and test. It
    ''' relies on the class having the four fields made by CreateInMemoryFeatureClass.
    ''' </summary>
    Sub CreateFeature(ByVal featureClass As IFeatureClass, ByVal shape As IGeometry, ByVal pErrorObject As abkontroll.TestError)
        Dim feature As IFeature = featureClass.CreateFeature
        feature.Shape = shape

        Dim iID As Integer = featureClass.FindField(abkontroll.ABKFuncs.conf.IDFieldName)
        feature.Value(iID) = pErrorObject.ID


        Dim iNahtusklass As Integer = featureClass.FindField("NAHTUSKLASS")
        feature.Value(iNahtusklass) = pErrorObject.ObjClassName

        Dim iAtribuut As Integer = featureClass.FindField("ATRIBUUT")
        feature.Value(iAtribuut) = pErrorObject.FieldName

        Dim iTest As Integer = featureClass.FindField("TEST")
        feature.Value(iTest) = pErrorObject.Test

        ' Store writes the feature; until then the values set above are not saved in the class.
        feature.Store()

    End Sub

    ''' <summary>
    ''' Returns the first layer whose name equals layerName, searching group layers too, or Nothing
    ''' when there is none. Unlike RunABKontroll's layer search, it does not upper-case the names.
    ''' </summary>
    Public Function GetLayerByName(ByVal pMxDoc As IMxDocument, ByVal layerName As String) As ILayer
        'search toc for layers with same name
        Dim resultLayer As ILayer = Nothing
        Dim pEnumLayers As IEnumLayer
        pEnumLayers = pMxDoc.FocusMap.Layers(Nothing, True)
        Dim pLayer As ILayer = pEnumLayers.Next
        While Not pLayer Is Nothing
            If pLayer.Name = layerName Then
                resultLayer = pLayer
                Exit While
            End If
            pLayer = pEnumLayers.Next
        End While
        Return resultLayer
    End Function
    ''' <summary>
    ''' Always builds a new layer over the class. It removes only the first old layer with the same
    ''' name, and adds the new one only when the class has features.
    ''' </summary>
    Public Sub AddLayerToMap(ByVal layerName As String, ByVal inMemoryFC As FeatureClass, ByVal pMxDoc As IMxDocument)
        Dim pError_FL As IFeatureLayer = New FeatureLayerClass
        Dim pPtmpLyr As ILayer
        Dim pMap As IMap = pMxDoc.FocusMap
        pError_FL.FeatureClass = inMemoryFC
        pError_FL.Name = layerName


        'remove old layer from TOC if exists
        pPtmpLyr = GetLayerByName(pMxDoc, layerName)
        If Not pPtmpLyr Is Nothing Then
            pMap.DeleteLayer(pPtmpLyr)
        End If

        'test if errors
        Dim pQ As IQueryFilter = New QueryFilterClass
        ' An empty where clause counts every feature.
        pQ.WhereClause = ""
        Dim iCount As Integer = pError_FL.FeatureClass.FeatureCount(pQ)
        If iCount > 0 Then
            'cause LayerFiles... uh oh
            pMxDoc.FocusMap.AddLayer(pError_FL)
            ' Set after adding, so the error layer is never picked up by selection tools.
            pError_FL.Selectable = False
        End If


    End Sub

End Module
