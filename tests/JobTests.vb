Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry

''' <summary>One short test for each job of the command, driven the way the host drives it.</summary>
Public Class JobTests
    ''' <summary>
    ''' Every stamp and deletion assertion in this class compares against this one name, read once
    ''' for the class.
    ''' </summary>
    Private Shared ReadOnly User As String = Utils.GetUserName()

    <Fact>
    Public Sub LoadTheCommand()
        ' MxCommands.Register skips a key that is already listed, so registering again in another
        ' test still leaves a single entry for this CLSID.
        clsEditorID.RegisterFunction(GetType(clsEditorID))
        Assert.Contains("HKEY_CLASSES_ROOT\CLSID\{cce896a0-2aa6-454f-983a-23b3c99eab17}", MxCommands.Keys)
        ' The seeded log has one E line dated two years back and one dated today. The asserts
        ' expect the old line to be dropped, the new one kept, and a trim line reporting 1 deleted
        ' row.
        Using s As New Session(log:="E " & Today.AddYears(-2) & " " & TimeOfDay & " - vana" & vbCrLf & "E " & Today & " " & TimeOfDay & " - uus" & vbCrLf)
            Assert.Equal("ETAK EditorID", s.Command.Caption)
            Assert.Equal("ETAK EditorID v. " & GetType(clsEditorID).Assembly.GetName().Version.ToString(), s.Command.Tooltip)
            ' The colour of pixel (0,0) is how these tests read the button's state: grey
            ' (160,160,160) before Start, green (0,160,0) once the command is enabled.
            Assert.Equal(Drawing.Color.FromArgb(160, 160, 160), s.Command.Bitmap.GetPixel(0, 0))
            Assert.DoesNotContain("vana", s.Log())
            Assert.Contains("uus", s.Log())
            Assert.Contains("Logifaili puhastamine: kustutatud 1 rida", s.Log())
            s.Start()
            Assert.True(s.Command.Enabled)
            Assert.Equal(Drawing.Color.FromArgb(0, 160, 0), s.Command.Bitmap.GetPixel(0, 0))
        End Using
    End Sub

    <Fact>
    Public Sub SetUpAtStartOfEditing()
        Using s As New Session()
            ' LogAll is switched on before Start, because the "OK nähtusklass" lines asserted
            ' below are only expected with it on.
            My.Settings.LogAll = True
            s.Start()
            ' And, not AndAlso, so all three flags are evaluated; the test fails if any one of
            ' them is False.
            Assert.True(s.Command.Enabled And s.Command.Checked And clsEditorID.m_pOn)
            ' The session's source tables yield three data sources and two height sources in the
            ' combos.
            Assert.Equal(3, s.Command.InfoDialog.DataSourceCombo.Items.Count)
            Assert.Equal(2, s.Command.InfoDialog.HeightSourceCombo.Items.Count)
            Assert.Contains("TERVIKLIK ETAK", s.Log())
            Assert.Contains("OK nähtusklass: hooned", s.Log())
            Assert.Contains("OK nähtusklass: teed", s.Log())
        End Using
    End Sub

    <Fact>
    Public Sub StampANewFeature()
        Using s As New Session()
            s.Start()
            ' The feature is read back by its OID, so the asserts see the stored values and not
            ' the in-memory object returned by Create.
            Dim f = s.Feature("hooned", s.Create("hooned", Session.Square(20, 20), "nimi", "Uus").OID)
            Assert.Equal(User, Session.Field(f, "looja"))
            Assert.Equal(User, Session.Field(f, "muutja"))
            Assert.IsType(Of Date)(Session.Field(f, "loomisaeg"))
            ' For a new feature the creation and modification times are expected to be equal.
            Assert.Equal(Session.Field(f, "loomisaeg"), Session.Field(f, "muutmisaeg"))
            Assert.Equal(1000, Session.Field(f, "etak_id"))
            ' Each source field is 1, which matches the default selections "Ortofoto(1)" and
            ' "Lidar(1)" that ShowTheInfoDialog checks.
            Assert.Equal({1, 1, 1}, {Session.Field(f, "andmeallikas"), Session.Field(f, "geom_andmeallikas"), Session.Field(f, "korgusallikas")})
        End Using
    End Sub

    <Fact>
    Public Sub StampAChangedFeature()
        Using s As New Session()
            s.Start()
            ' An attribute-only edit: the updater and its time are stamped and andmeallikas
            ' becomes 1, but geom_andmeallikas stays DBNull. Only the shape change below fills it.
            Session.Store(s.Feature("teed", 1), "nimi", "Uus nimi")
            Dim f = s.Feature("teed", 1)
            Assert.Equal(User, Session.Field(f, "muutja"))
            Assert.IsType(Of Date)(Session.Field(f, "muutmisaeg"))
            Assert.Equal(1, Session.Field(f, "andmeallikas"))
            Assert.IsType(Of DBNull)(Session.Field(f, "geom_andmeallikas"))
            ' Replacing the shape is what makes geom_andmeallikas and korgusallikas both 1 after
            ' the store.
            f.Shape = New Polyline(New Point(0, 0), New Point(60, 0))
            f.Store()
            f = s.Feature("teed", 1)
            Assert.Equal({1, 1}, {Session.Field(f, "geom_andmeallikas"), Session.Field(f, "korgusallikas")})
        End Using
    End Sub

    <Fact>
    Public Sub LogADeletion()
        Using s As New Session()
            s.Start()
            ' Single fails on zero rows or on more than one, so exactly one kustutustes row must
            ' be written for one delete. The empty hooned afterwards shows the session starts with
            ' only feature 1 in that class.
            s.Feature("hooned", 1).Delete()
            Dim logged = s.Rows("kustutused").Single()
            Assert.Equal({1, User, "hooned"}, {Session.Field(logged, "etak_id"), Session.Field(logged, "kustutaja"), Session.Field(logged, "andmekiht")})
            Assert.IsType(Of Date)(Session.Field(logged, "kuupaev"))
            Assert.Empty(s.Rows("hooned"))
        End Using
    End Sub

    <Fact>
    Public Sub WarnOnMassChanges()
        Using s As New Session()
            ' With the limit at 2, five stores of the same feature are expected to give exactly
            ' one warning, and a sixth store a second one.
            My.Settings.Masschanges = 2
            s.Start()
            For i = 1 To 5
                Session.Store(s.Feature("hooned", 1), "nimi", "nimi " & i)
            Next
            Assert.Single(s.Messages)
            Assert.StartsWith("Hoiatus!  Oled salvestamata muutnud rohkem kui 2 objekti!", s.Messages(0))
            Session.Store(s.Feature("hooned", 1), "nimi", "nimi 6")
            Assert.Equal(2, s.Messages.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ShowTheInfoDialog()
        Using s As New Session()
            s.Start()
            s.Command.OnClick()
            Dim info = s.Command.InfoDialog
            Assert.True(info.Visible)
            ' The status, ID-filling and user labels are checked together as one array.
            Assert.Equal({"TÖÖTAB", "(täidab ID välju)", User}, {info.StatusLabel.Text, info.IDInfo.Text, info.UserLabel.Text})
            Assert.EndsWith("ABKontroll v.1.0.0", info.VersionLabel.Text)
            Assert.Equal({"Ortofoto(1)", "Lidar(1)"}, {info.DataSourceCombo.SelectedItem, info.HeightSourceCombo.SelectedItem})
            Assert.Equal(3, info.DataSourceCombo.Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ApplyAChosenSource()
        Using s As New Session()
            s.Start()
            s.Command.OnClick()
            ' Choosing code 2 in both combos and pressing OK hides the dialog. The Datasource
            ' setting becomes 2 (compared as a Double), and a feature created afterwards carries 2
            ' in both source fields.
            s.Command.InfoDialog.DataSourceCombo.SelectedItem = "Välimõõdistus(2)"
            s.Command.InfoDialog.HeightSourceCombo.SelectedItem = "GNSS(2)"
            s.Command.InfoDialog.OKButton.PerformClick()
            Assert.False(s.Command.InfoDialog.Visible)
            Assert.Equal(2D, My.Settings.Datasource)
            Dim f = s.Create("hooned", Session.Square(20, 20), "nimi", "Uus")
            Assert.Equal({2, 2}, {Session.Field(f, "andmeallikas"), Session.Field(f, "korgusallikas")})
        End Using
    End Sub

    <Fact>
    Public Sub CloseTheInfoDialog()
        Using s As New Session()
            s.Start()
            s.Command.OnClick()
            Dim info = s.Command.InfoDialog
            ' Both the cancel button and Close are expected to hide the dialog. Close must not
            ' dispose it, because the command still holds and reuses the same instance.
            info.CancelButton_Renamed.PerformClick()
            Assert.False(info.Visible)
            s.Command.OnClick()
            info.Close()
            Assert.False(info.Visible Or info.IsDisposed)
            Assert.Same(info, s.Command.InfoDialog)
        End Using
    End Sub

    <Fact>
    Public Sub EditTheSettings()
        Using s As New Session()
            s.Start()
            s.Command.OnClick()
            s.Command.InfoDialog.ConfB.PerformClick()
            Assert.True(s.Command.ConfDialog.Visible)
            ' Masschanges is changed in memory before pressing Salvesta. Reload then re-reads the
            ' stored settings, so reading back 7 shows the save wrote it. Ds_table keeps its value
            ' and the command stays on.
            My.Settings.Masschanges = 7
            s.Command.ConfDialog.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Salvesta").PerformClick()
            Assert.False(ConfForm.viga Or s.Command.ConfDialog.Visible)
            My.Settings.Reload()
            Assert.Equal(7D, My.Settings.Masschanges)
            Assert.Equal("andmeallikad", My.Settings.Ds_table)
            Assert.True(clsEditorID.m_pOn)
        End Using
    End Sub

    <Fact>
    Public Sub OpenTheManual()
        Using s As New Session()
            s.Start()
            s.Command.OnClick()
            ' Control.OnClick is protected, so it is invoked by reflection to raise Manuaal's
            ' Click event. The message is expected because no program is found to open the manual.
            GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(s.Command.InfoDialog.Manuaal, {EventArgs.Empty})
            Assert.Contains("Ei leitud programmi kasutusjuhendi (.pdf formaadis) avamiseks", s.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub QualityCheckOnSave()
        Using s As New Session()
            ' Quality checking is set up before Start. The unnamed building fails notnull. The
            ' road repeats (5,5): in Test.Passes, i runs from 1 to 2, and at i = 2 the point (5,5)
            ' equals the point before it, so one location is recorded.
            Session.UseQualityCheck()
            s.Start()
            s.Create("hooned", Session.Square(20, 20))
            s.Create("teed", New Polyline(New Point(0, 0), New Point(5, 5), New Point(5, 5)), "nimi", "Tee")
            ' Saving on StopEditing(True) is what runs the check and fills the error dialog.
            s.App.Editor.StopEditing(True)
            ' Each list row is reduced to its first four cells, joined by "|", so that whole rows
            ' can be compared as strings.
            Dim errors = s.Command.ErrDialog.TestErrors.Items.Cast(Of ListViewItem)().Select(Function(i) String.Join("|", i.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Take(4).Select(Function(c) c.Text))).ToList()
            Assert.True(s.Command.ErrDialog.Visible)
            ' The IDs 1000 and 1001 are the stamps given to the two new features, in the order
            ' they were created.
            Assert.Equal({"hooned|1000|nimi|notnull", "teed|1001|shape|dupvertex: veapunkt 1"}, errors)
            Assert.Equal("etak_id", s.Command.ErrDialog.TestErrors.Columns(1).Text)
            ' The three abvead_ layers, keyed by name, are each expected to hold exactly one
            ' feature after this check.
            Dim layers = Enumerable.Range(0, s.Document.FocusMap.LayerCount).Select(Function(i) CType(s.Document.FocusMap.Layer(i), IFeatureLayer)).Where(Function(l) l.Name.StartsWith("abvead_")).ToDictionary(Function(l) l.Name, Function(l) l.FeatureClass.FeatureCount(Nothing))
            Assert.Equal(New Dictionary(Of String, Integer) From {{"abvead_j", 1}, {"abvead_a", 1}, {"abvead_vp", 1}}, layers)
        End Using
    End Sub

    <Fact>
    Public Sub LayerAddedWhileEditing()
        Using s As New Session()
            My.Settings.LogAll = True
            s.Start()
            ' Splitting on " - Setup" gives one more part than there are occurrences, so the
            ' difference between two calls counts the setups run in between.
            Dim setups = Function() s.Log().Split({" - Setup"}, StringSplitOptions.None).Length
            Dim before = setups()
            ' A layer named abvead_a is expected not to trigger a setup, while an ordinary layer
            ' triggers one setup and one warning message.
            s.Document.FocusMap.AddLayer(New FeatureLayer With {.Name = "abvead_a", .FeatureClass = s.Workspace.OpenFeatureClass("hooned")})
            Assert.Equal(before, setups())
            s.Document.FocusMap.AddLayer(New FeatureLayer With {.Name = "teed 2", .FeatureClass = s.Workspace.OpenFeatureClass("teed")})
            Assert.Equal(before + 1, setups())
            Assert.Single(s.Messages)
            Assert.StartsWith("Andmekiht lisati edit sessiooni ajal.", s.Messages(0))
        End Using
    End Sub

    <Fact>
    Public Sub DocumentNewOpenClose()
        Try
            ' The leading DROP IF EXISTS clears a table left over from an earlier run, and the
            ' Finally block drops it again even when an assertion fails.
            Using s As New Session("DROP TABLE IF EXISTS abvead_p; CREATE TABLE abvead_p (objectid serial PRIMARY KEY, shape point);")
                s.Start()
                s.Document.Create()
                Assert.False(s.Command.Enabled)
                s.Document.Open(s.Workspace)
                ' Reopening the workspace is expected to give only the hooned and teed layers, not
                ' abvead_p.
                Assert.Equal({"hooned", "teed"}, Enumerable.Range(0, s.Document.FocusMap.LayerCount).Select(Function(i) s.Document.FocusMap.Layer(i).Name))
                s.Command.OnClick()
                s.Document.Close()
                Assert.False(s.Command.InfoDialog.Visible)
            End Using
        Finally
            Session.Execute("DROP TABLE abvead_p;")
        End Try
    End Sub

    <Fact>
    Public Sub StopEditing()
        Using s As New Session()
            s.Start()
            Assert.True(s.Command.Enabled)
            ' Stopping editing without saving disables the command.
            s.App.Editor.StopEditing(False)
            Assert.False(s.Command.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub WriteAndTrimTheLog()
        Using s As New Session()
            ' A two-line W entry is written first. Then an entry dated 364 days back, and one
            ' dated 365 days back with a continuation line, are appended.
            Utils.LogError("uus rida" & vbCrLf & "jätk", "W")
            File.AppendAllText(Utils.GetLogFileName(), "I " & Today.AddDays(-364) & " " & TimeOfDay & " - jääb" & vbCrLf & "I " & Today.AddDays(-365) & " " & TimeOfDay & " - läheb" & vbCrLf & "jätk" & vbCrLf)
            Utils.ClearLogFile()
            Dim lines = File.ReadAllLines(Utils.GetLogFileName())
            ' Four lines remain: the W line, its continuation, the 364-day entry and the trim
            ' line. The 365-day entry went together with its continuation line, hence "kustutatud
            ' 2 rida".
            Assert.Equal(4, lines.Length)
            Assert.StartsWith("W " & Today, lines(0))
            Assert.EndsWith(" - uus rida", lines(0))
            Assert.Equal("jätk", lines(1))
            Assert.EndsWith(" - jääb", lines(2))
            Assert.EndsWith(" - Logifaili puhastamine: kustutatud 2 rida", lines(3))
        End Using
    End Sub

    <Fact>
    Public Sub SourceLookUps()
        Using s As New Session()
            s.Start()
            ' FindDSCode returns the code inside the parentheses as a String, and the Integer -1
            ' when the name has none.
            Assert.Equal("3", s.Command.FindDSCode("Põhikaart(3)"))
            Assert.Equal(-1, s.Command.FindDSCode("Põhikaart"))
            Assert.Equal("2", s.Command.FindHSCode("GNSS(2)"))
            Assert.Equal(-1, s.Command.FindHSCode("GNSS"))
            Assert.True(s.Command.FindUseHS("GNSS(2)"))
            ' Selecting by code 2 puts "Välimõõdistus(2)" into the data-source combo.
            s.Command.DSDictSelect(clsEditorID.DSDict, 2)
            Assert.Equal("Välimõõdistus(2)", s.Command.InfoDialog.DataSourceCombo.SelectedItem)
        End Using
    End Sub
End Class
