Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry

''' <summary>The rules, branches and error paths that the jobs rest on.</summary>
Public Class RuleTests
    ''' <summary>
    ''' Every stamp and message assertion in this class compares against this name.
    ''' </summary>
    Private Shared ReadOnly User As String = Utils.GetUserName()

    ''' <summary>
    ''' Each row gives SQL run on the session's data, an optional setting and its value, and the
    ''' expected log reasons separated by "|". The cases are: a missing table, a renamed field, a
    ''' duplicate code 1, a four-part table name, unknown codes 9, and wrong field types with a
    ''' missing muutja.
    ''' </summary>
    <Theory>
    <InlineData("DROP TABLE andmeallikad;", "", "", "Ei leita tabelit/nähtusklassi 'andmeallikad'")>
    <InlineData("ALTER TABLE korgusallikad RENAME nimi TO nimetus;", "", "", "Ei leita välja nimi tabelis korgusallikad")>
    <InlineData("INSERT INTO andmeallikad (nimi, kood) VALUES ('Teine', 1);", "", "", "Tabelis 'andmeallikad' on mitu kirjet koodiga 1!")>
    <InlineData("", "Ds_table", "db.public.andmeallikad.x", "Tabeli 'db.public.andmeallikad.x' nimi ei vasta PostgreSQL nõuetele!")>
    <InlineData("", "Datasource", "9", "Andmeallikate tabelis puudub kood 9!")>
    <InlineData("", "Heightsource", "9", "Kõrgusallikate tabelis puudub kood 9!")>
    <InlineData("ALTER TABLE hooned ALTER etak_id TYPE text, ALTER loomisaeg TYPE text, ALTER looja TYPE integer USING NULL; ALTER TABLE teed DROP muutja;", "LogAll", "True",
                "väli etak_id peab olema täisarv: kiht hooned|väli loomisaeg peab olema kuupäev: kiht hooned|väli looja peab olema tekst: kiht hooned|Kihil teed puudub atribuut muutja")>
    Public Sub SetupIsOffWithTheReasonLogged(ByVal sql As String, ByVal setting As String, ByVal value As String, ByVal reasons As String)
        Using s As New Session(sql)
            ' CallByName with Let sets the named My.Settings property from the string, and late
            ' binding converts the value to the setting's type.
            If setting <> "" Then CallByName(My.Settings, setting, CallType.Let, value)
            s.Start()
            ' With setup refused, the command must be neither on nor checked; Or evaluates both.
            Assert.False(clsEditorID.m_pOn Or s.Command.Checked)
            For Each reason In reasons.Split("|"c)
                Assert.Contains(reason, s.Log())
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Both a dropped sequence and an unqualified sequence name leave the command on, but with no
    ''' ID filling, so new features get -1.
    ''' </summary>
    <Theory>
    <InlineData("DROP SEQUENCE etak_id_seq;", "public.etak_id_seq")>
    <InlineData("", "etak_id_seq")>
    Public Sub WithoutTheSequenceTheIdIsMinusOne(ByVal sql As String, ByVal sequence As String)
        Using s As New Session(sql)
            My.Settings.Sequence = sequence
            s.Start()
            Assert.True(clsEditorID.m_pOn)
            Assert.Equal("(ei täida ID välju)", s.Command.InfoDialog.IDInfo.Text)
            Assert.Equal(-1, Session.Field(s.Create("hooned", Session.Square(0, 0), "nimi", "x"), "etak_id"))
        End Using
    End Sub

    <Fact>
    Public Sub AnIdOfZeroIsReplacedAndAnyOtherKept()
        ' All buildings start with etak_id 0. Storing the building replaces it with a fresh 1000,
        ' while the road's existing 2 is kept.
        Using s As New Session("UPDATE hooned SET etak_id = 0;")
            s.Start()
            Assert.Equal(1000, Session.Field(Session.Store(s.Feature("hooned", 1), "nimi", "x"), "etak_id"))
            Assert.Equal(2, Session.Field(Session.Store(s.Feature("teed", 1), "nimi", "x"), "etak_id"))
        End Using
    End Sub

    ''' <summary>
    ''' The rows cover changing protected fields alone or together with a name change. The message
    ''' is singular for one field and plural for two, and no message is expected when both fields
    ''' change alone.
    ''' </summary>
    <Theory>
    <InlineData("looja", True, "Väli LOOJA ei ole kasutaja poolt muudetav!")>
    <InlineData("looja muutja", True, "Väljad LOOJA MUUTJA ei ole kasutaja poolt muudetavad!")>
    <InlineData("looja", False, "Väli LOOJA ei ole kasutaja poolt muudetav!")>
    <InlineData("looja muutja", False, "")>
    Public Sub ProtectedFieldsAreReverted(ByVal fields As String, ByVal otherChange As Boolean, ByVal message As String)
        Using s As New Session("UPDATE hooned SET looja = 'Algne', muutja = 'Algne';")
            s.Start()
            ' Builds name and value pairs for Store; for example, "looja muutja" gives
            ' {"looja","Keegi","muutja","Keegi"}.
            Dim values = fields.Split(" "c).SelectMany(Function(n) {n, "Keegi"}).ToList()
            If otherChange Then values.AddRange({"nimi", "Uus"})
            Session.Store(s.Feature("hooned", 1), values.ToArray())
            Dim f = s.Feature("hooned", 1)
            Assert.Equal(If(message = "", {}, {message}), s.Messages)
            Assert.Equal("Algne", Session.Field(f, "looja"))
            ' The protected values revert to "Algne". muutja takes the user's name only when a
            ' real change was stored, and nimi otherwise keeps "Vana maja".
            Assert.Equal(If(otherChange, User, "Algne"), Session.Field(f, "muutja"))
            Assert.Equal(If(otherChange, "Uus", "Vana maja"), Session.Field(f, "nimi"))
        End Using
    End Sub

    <Fact>
    Public Sub AnUnknownSourceTurnsTheCommandOff()
        Using s As New Session()
            s.Start()
            s.Command.OnClick()
            ' Index -1 leaves no height source selected, so OK reports an empty source, turns the
            ' command off and hides the dialog.
            s.Command.InfoDialog.HeightSourceCombo.SelectedIndex = -1
            s.Command.InfoDialog.OKButton.PerformClick()
            Assert.Equal({"Mingi jama kõrgusallikatega!" & Environment.NewLine & "Allikas: "}, s.Messages)
            Assert.False(clsEditorID.m_pOn Or s.Command.Checked Or s.Command.InfoDialog.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub ASettingsSaveThatFailsIsShownAndTurnsTheCommandOff()
        Using s As New Session()
            s.Start()
            My.Settings.Save()
            ' After a first save there is exactly one user.config under the session folder.
            ' Replacing it with a directory of the same name makes the next save fail.
            Dim saved = Directory.GetFiles(Session.Folder, "user.config", SearchOption.AllDirectories).Single()
            File.Delete(saved)
            Directory.CreateDirectory(saved)
            s.Command.OnClick()
            s.Command.InfoDialog.ConfB.PerformClick()
            s.Command.ConfDialog.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Salvesta").PerformClick()
            ' A failed save is expected to set viga, keep the dialog open with a message in
            ' errlabel, and turn the command off.
            Assert.True(ConfForm.viga And s.Command.ConfDialog.Visible)
            Assert.NotEqual("", s.Command.ConfDialog.errlabel.Text)
            Assert.False(clsEditorID.m_pOn)
        End Using
    End Sub

    <Fact>
    Public Sub AQualityCheckWithoutErrorsHidesItsDialog()
        Using s As New Session()
            Session.UseQualityCheck()
            s.Start()
            ' The error dialog is shown beforehand so the test can check that a clean save hides
            ' it. The layer count stays 2 because no error layers are added.
            s.Command.ErrDialog.Show()
            s.Create("hooned", Session.Square(20, 20), "nimi", "Nimega")
            s.App.Editor.StopEditing(True)
            Assert.False(s.Command.ErrDialog.Visible)
            Assert.Equal(2, s.Document.FocusMap.LayerCount)
        End Using
    End Sub

    <Fact>
    Public Sub SelectingErrorsSkipsAClassWithoutALayerOfItsName()
        Using s As New Session()
            Session.UseQualityCheck()
            s.Start()
            ' With the building layer renamed, only the road layer is matched by name, so only
            ' road feature 2 (the new one, after existing feature 1) is selected. There is no
            ' message, and both errors are still listed.
            CType(s.Document.FocusMap.Layer(0), FeatureLayer).Name = "Hooned kaardil"
            s.Create("hooned", Session.Square(20, 20))
            s.Create("teed", New Polyline(New Point(0, 0), New Point(5, 5), New Point(5, 5)), "nimi", "Tee")
            Utils.RunABKontroll(True, s.App.Editor, s.Command.ErrDialog)
            Assert.Empty(s.Messages)
            Assert.Equal(2, s.Command.ErrDialog.TestErrors.Items.Count)
            Assert.Equal({2}, CType(s.Document.FocusMap.Layer(1), FeatureLayer).SelectedIDs)
        End Using
    End Sub

    <Fact>
    Public Sub AQualityCheckTurnedOnWithRakendaRunsOnSave()
        Using s As New Session()
            s.Start()
            ' Here quality checking is enabled after Start, and pressing OK in the info dialog is
            ' what makes the check run on save.
            Session.UseQualityCheck()
            s.Command.OnClick()
            s.Command.InfoDialog.OKButton.PerformClick()
            s.Create("hooned", Session.Square(20, 20))
            s.App.Editor.StopEditing(True)
            Assert.Equal(1, s.Command.ErrDialog.TestErrors.Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub OneTableLookUpsTakeTheHeightCodeFromTheDataSource()
        ' Each data source gets a height code of kood + 10. Pointing the height table at
        ' andmeallikad with field korgus makes the lookups use one table: code 2 gives 12, a name
        ' missing from that table gives -1 with one message, and the default source 1 gives 11.
        Using s As New Session("ALTER TABLE andmeallikad ADD korgus integer; UPDATE andmeallikad SET korgus = kood + 10;")
            My.Settings.Hs_table = "andmeallikad"
            My.Settings.Hs_Table_Code_Field = "korgus"
            s.Start()
            Assert.True(clsEditorID.DSHSOneTable)
            Assert.Equal(12, s.Command.FindHSCode("Välimõõdistus(2)"))
            Assert.Empty(s.Messages)
            Assert.Equal(-1, s.Command.FindHSCode("GNSS(2)"))
            Assert.Single(s.Messages)
            Assert.Equal(11, Session.Field(s.Create("hooned", Session.Square(0, 0), "nimi", "x"), "korgusallikas"))
        End Using
    End Sub

    <Fact>
    Public Sub EachFieldKeyFindsItsIndex()
        Dim info As New clsFieldInfo
        info.SetFields()
        ' Each key in Fields, followed by "FieldIndex", names a property; they are set by name to
        ' 10 to 17. The final assertion fixes the key order as ID, HS, DS, GeomDS, Creator,
        ' CreationTime, Updater, UpdateTime.
        For i = 0 To 7
            CallByName(info, info.Fields(i) & "FieldIndex", CallType.Set, i + 10)
        Next
        For i = 0 To 7
            Assert.Equal(i + 10, info.FieldIndex(info.Fields(i)))
        Next
        Assert.Equal({10, 11, 12, 13, 14, 15, 16, 17}, {info.IDFieldIndex, info.HSFieldIndex, info.DSFieldIndex, info.GeomDSFieldIndex, info.CreatorFieldIndex, info.CreationTimeFieldIndex, info.UpdaterFieldIndex, info.UpdateTimeFieldIndex})
    End Sub

    <Fact>
    Public Sub FindDictIndexGivesTheFirstKeyWithTheExactName()
        ' Two entries share the exact name "A(1)", and one differs only in case. The lookup is
        ' expected to return the first exact-case match, and -1 when no name matches.
        Dim sources As New Dictionary(Of String, Object) From {
            {"1", New DataSource With {.Name = "A(1)"}}, {"2", New DataSource With {.Name = "a(1)"}}, {"3", New DataSource With {.Name = "A(1)"}}}
        Assert.Equal("1", Utils.FindDictIndex(sources, "A(1)"))
        Assert.Equal("2", Utils.FindDictIndex(sources, "a(1)"))
        Assert.Equal(-1, Utils.FindDictIndex(sources, "A"))
    End Sub

    <Fact>
    Public Sub TrimCompleteDropsControlCharactersAtBothEnds()
        ' Tabs, spaces and line breaks are stripped from both ends, but the inner tab is kept.
        ' Input that is all whitespace, or empty, gives "".
        Assert.Equal("a" & vbTab & "b", Utils.TrimComplete(vbTab & " a" & vbTab & "b" & vbCrLf))
        Assert.Equal("", Utils.TrimComplete(" " & vbLf))
        Assert.Equal("", Utils.TrimComplete(""))
    End Sub

    <Fact>
    Public Sub TrimComplete2DropsControlCharactersAtBothEndsWithoutAMessage()
        Using s As New Session()
            Assert.Equal("a" & vbTab & "b", Utils.TrimComplete2(vbTab & " a" & vbTab & "b" & vbCrLf))
            ' A NUL character in the middle ends the result at "a", while an inner tab is kept; no
            ' message is shown either way.
            Assert.Equal("a", Utils.TrimComplete2(" a" & Chr(0) & "b "))
            Assert.Empty(s.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub ContainsFCMatchesNamesWithOrWithoutAnOwner()
        ' The keys are upper case. "public.hooned" matches HOONED and "teed" matches SCHEMA.TEED,
        ' so owners are ignored and case does not matter. "roads" does not match MYROADS, so this
        ' is not a substring match.
        Dim classes = {"HOONED", "SCHEMA.TEED", "MYROADS"}.Select(Function(n) New KeyValuePair(Of String, abkontroll.FeatureClass)(n, New abkontroll.FeatureClass(n))).ToList()
        Assert.Equal({"HOONED"}, Utils.ContainsFC(classes, "public.hooned").Select(Function(c) c.Key))
        Assert.Equal({"SCHEMA.TEED"}, Utils.ContainsFC(classes, "teed").Select(Function(c) c.Key))
        Assert.Empty(Utils.ContainsFC(classes, "roads"))
    End Sub
End Class
