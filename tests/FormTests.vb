<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test shows a new Form1 in a new working directory that holds D:/EDK_Files/IL_Daten, the folder
''' that MONO_IOMAP=all maps the form's fixed D:\EDK_Files\IL_Daten paths to.
''' </summary>
Public MustInherit Class FormTest
    Implements IDisposable

    ''' <summary>
    ''' Without a leading slash this path resolves against the current directory, so each test's
    ''' files land in its own temporary folder.
    ''' </summary>
    Protected Const Data As String = "D:/EDK_Files/IL_Daten/"
    Protected Const Muster As String = Data & "20140630_Adressen_Muster/"
    ''' <summary>Demo_Partnerstamm.xml as WriteDemo writes it; its third line is empty.</summary>
    Protected Shared ReadOnly DemoLines As String() = {
        "<?xml version=""1.0"" encoding=""utf-8""?>", "<Partnerstamm>", "",
        "<Kopf><Datum>2014-06-30</Datum><Quelle>EDOKA</Quelle></Kopf>",
        "<Mandant><MandantNr>1</MandantNr><Partnerliste>",
        Partner("1001", "Müller", "Anna", "Zürich", "1002"), Partner("1002", "Größer", "Beat", "Bern", "1001"),
        "</Partnerliste></Mandant>", "</Partnerstamm>"}
    ''' <summary>
    ''' This initializer runs before the constructor body, so Form1 is built in the previous working
    ''' directory; only Show happens in the new one.
    ''' </summary>
    Protected ReadOnly Window As New Form1

    Protected Sub New()
        ' The working directory is process-wide, which is why the assembly attribute runs test
        ' collections one at a time.
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Directory.CreateDirectory(Muster)
        ' Showing is needed because PerformClick does nothing on a button that cannot be selected.
        Window.Show()
    End Sub

    ''' <summary>
    ''' Builds one Partner element on a single line, with one address and one Ehepartner link to
    ''' partner zu; the SQL tests expect these values back.
    ''' </summary>
    Private Shared Function Partner(number As String, name As String, vorname As String, ort As String, zu As String) As String
        Return $"<Partner><PartnerNr>{number}</PartnerNr><Name>{name}</Name><Vorname>{vorname}</Vorname>" &
            $"<Adressliste><Adresse><PartnerNr>{number}</PartnerNr><Strasse>Seeweg 1</Strasse><PLZ>8001</PLZ><Ort>{ort}</Ort></Adresse></Adressliste>" &
            $"<Beziehungsliste><Personenbeziehung><PartnerNr>{number}</PartnerNr><ZuPartnerNr>{zu}</ZuPartnerNr><Art>Ehepartner</Art></Personenbeziehung></Beziehungsliste></Partner>"
    End Function

    Protected Shared Sub WriteDemo()
        File.WriteAllLines(Data & "Demo_Partnerstamm.xml", DemoLines)
    End Sub

    Protected Function Box(name As String) As TextBox
        Return Window.Controls(name)
    End Function

    ''' <summary>Clicks a button and closes the message box that the click opens; returns its message, or Nothing.</summary>
    Protected Function Click(button As String) As String
        Return Answer(AddressOf CType(Window.Controls(button), Button).PerformClick)
    End Function

    ''' <summary>Runs an action on the form's thread and closes the message box that it opens; returns its message, or Nothing.</summary>
    Protected Function Answer(action As Action) As String
        Dim message As String = Nothing
        ' A Windows Forms timer ticks on the form's thread, and still does while the action waits
        ' in a modal message box, since that box pumps messages.
        Dim closer As New Timer With {.Interval = 50}
        AddHandler closer.Tick, Sub()
                                    ' ToList snapshots the forms because Close removes them from
                                    ' OpenForms; with several open forms, the last one's text
                                    ' wins.
                                    For Each other In Application.OpenForms.Cast(Of Form).Where(Function(f) f IsNot Window).ToList()
                                        ' The message box appears among the open forms, and its
                                        ' text is read by reflection from a private field.
                                        message = other.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(other)
                                        other.Close()
                                    Next
                                End Sub
        closer.Start()
        action()
        closer.Dispose()
        Return message
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Window.Dispose()
    End Sub
End Class

Public Class FileJobs
    Inherits FormTest

    <Fact>
    Public Sub StartShowsTheTenControlsEnabled()
        Assert.Equal(10, Window.Controls.Count)
        Assert.All(Window.Controls.Cast(Of Control), Sub(control) Assert.True(control.Enabled, control.Name))
    End Sub

    <Fact>
    Public Sub ConvertEscapesEveryElementLineToTheEnd()
        ' Code page 1252 stores ü and ö as single bytes; the expected output has them as &#252;
        ' and &#246;, and & as &amp;.
        File.WriteAllLines(Muster & "BNK010L_SMPB_EDOKA_ADDR_FULL_20140701090800.xml",
            {"<?xml version=""1.0""?>", "<Adressen>", "<Name>Müller & Söhne</Name>", "", "<Ort>a>b</Ort>", "</Adressen>"},
            Encoding.GetEncoding(1252))
        Click("Button1")
        Dim lines = File.ReadAllLines(Muster & "Dummy_XML_Mod.xml")
        Assert.Equal("<Name>M&#252;ller &amp; S&#246;hne</Name>", lines(2))
        ' Index 3 is the empty input line and is not checked; everything after it must still be
        ' escaped, up to the closing tag.
        Assert.Equal({"<Ort>a&gt;b</Ort>", "</Adressen>"}, lines.Skip(4))
    End Sub

    <Fact>
    Public Sub ReadAndShowLinesShowsTheLinesFromTextBox1ToTextBox3()
        WriteDemo()
        Box("TextBox1").Text = "2"
        Box("TextBox3").Text = "4"
        Click("Button3")
        Assert.Equal(vbCrLf & String.Join(vbCrLf, DemoLines, 1, 3), Box("TextBox2").Text)
    End Sub

    <Fact>
    Public Sub CheckToLoadToDatasetStartsEachLoadFromAnEmptyDataSet()
        WriteDemo()
        Assert.Equal("8", Click("Button2"))
        Click("Button2")
        Box("txtTableNo").Text = "3"
        ' Table 3 still has 2 rows after two loads; had the second load added to the first, it
        ' would have 4.
        Assert.Equal("2", Click("btnShowINGrid"))
    End Sub

    <Fact>
    Public Sub CheckToLoadToDatasetShowsTheErrorOfAMissingFile()
        Assert.Contains("Demo_Partnerstamm.xml", Click("Button2"))
    End Sub

    <Fact>
    Public Sub ShowInGridShowsTheTableAndItsRowCount()
        WriteDemo()
        Click("Button2")
        Box("txtTableNo").Text = "5"
        Assert.Equal("2", Click("btnShowINGrid"))
        ' DataSource is an Object, so TableName is read late-bound.
        Assert.Equal("Adresse", CType(Window.Controls("DataGridView1"), DataGridView).DataSource.TableName)
    End Sub

    <Fact>
    Public Sub LoadXMLDocRepairsABareAmpersandAndLessThan()
        Dim export = Muster & "BNK020L_SMPB_EDOKA_ADDR_FULL_20140627153241"
        File.WriteAllLines(export & ".xml", {"<?xml version=""1.0"" encoding=""utf-8""?>", "<Adressen>", "<Name>Müller & Co</Name>", "  <Name>A<B</Name>", "<Name>A &amp; B & C</Name>", "</Adressen>"})
        ' Running on a thread-pool thread lets the 30-second wait fail the test instead of hanging
        ' it.
        Dim load = Task.Run(AddressOf Window.LoadXMLDoc)
        Assert.True(load.Wait(30000), "LoadXMLDoc did not end")
        ' The bare & and < come back as plain text, while the &amp; already present is not escaped
        ' twice, giving A & B & C.
        Assert.Equal({"Müller & Co", "A<B", "A & B & C"}, load.Result.GetElementsByTagName("Name").Cast(Of XmlNode).Select(Function(node) node.InnerText))
        Assert.True(File.Exists(export & "_mod.xml"))
    End Sub

    <Fact>
    Public Sub LoadXMLDocKeepsTheExportWhenItCannotRepairIt()
        Dim export = Muster & "BNK020L_SMPB_EDOKA_ADDR_FULL_20140627153241"
        Dim lines = {"<?xml version=""1.0"" encoding=""utf-8""?>", "<Adressen>", "<Name>Müller</Name>", "</Adressen"}
        File.WriteAllLines(export & ".xml", lines)
        Assert.ThrowsAny(Of Exception)(AddressOf Window.LoadXMLDoc)
        Assert.Equal(lines, File.ReadAllLines(export & ".xml"))

        ' The copy fails when a folder stands in its place.
        File.Delete(export & "_mod.xml")
        Directory.CreateDirectory(export & "_mod.xml")
        ' This time the failure opens a message box; Answer closes it, and a non-Nothing text
        ' proves it was shown.
        Assert.NotNull(Answer(Sub() Assert.ThrowsAny(Of Exception)(AddressOf Window.LoadXMLDoc)))
        Assert.Equal(lines, File.ReadAllLines(export & ".xml"))
    End Sub
End Class

''' <summary>Runs the SQL Server stand-in, stubs/sqlserver.py, on a new database for the SQL jobs.</summary>
Public Class StandIn
    Implements IDisposable

    Private ReadOnly Server As Process

    Public Sub New()
        Dim script = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "sqlserver.py")
        ' Appending .sqlite to a newly created unique temporary name gives each fixture its own
        ' database file.
        Server = Process.Start(New ProcessStartInfo("python3", $"""{script}"" --db ""{Path.GetTempFileName()}.sqlite""") With
            {.UseShellExecute = False, .RedirectStandardOutput = True})
        Server.StandardOutput.ReadLine() ' listening on 127.0.0.1:1433
    End Sub

    ''' <summary>The rows of a table, each as its values joined with "|".</summary>
    Public Shared Function Rows(table As String) As String()
        Dim result As New DataTable
        ' The query has no ORDER BY, so the assertions rely on rows coming back in insertion
        ' order.
        Using adapter As New SqlClient.SqlDataAdapter("Select * from " & table, ConfigurationManager.ConnectionStrings("edoka").ConnectionString)
            adapter.Fill(result)
        End Using
        Return result.Rows.Cast(Of DataRow).Select(Function(row) String.Join("|", row.ItemArray)).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
    End Sub
End Class

''' <summary>
''' All tests of this class share one StandIn and thus one database.
''' </summary>
Public Class SqlJobs
    Inherits FormTest
    Implements IClassFixture(Of StandIn)

    <Fact>
    Public Sub LoadToSqlServerAddsTheThreeTablesOnEveryLoad()
        WriteDemo()
        For load = 1 To 2
            Click("Button2")
            Click("Button4")
        Next
        ' Rows are appended, not replaced, so each table holds the two demo rows once per load.
        Dim twice = Function(rows As String()) rows.Concat(rows)
        Assert.Equal(twice({"1001|Müller|Anna", "1002|Größer|Beat"}), StandIn.Rows("__IL_Partner"))
        Assert.Equal(twice({"1001|Seeweg 1|8001|Zürich", "1002|Seeweg 1|8001|Bern"}), StandIn.Rows("__IL_Adressen"))
        Assert.Equal(twice({"1001|1002|Ehepartner", "1002|1001|Ehepartner"}), StandIn.Rows("__IL_Personenbeziehung"))
    End Sub

    <Fact>
    Public Sub UpdateIlPartnerAdresseCopiesThePartnerTable()
        WriteDemo()
        Click("Button2")
        ' Called on the test thread, which also created the form; the table must hold only the
        ' partner columns.
        Window.update_il_Partner_Adresse()
        Assert.Equal({"1001|Müller|Anna", "1002|Größer|Beat"}, StandIn.Rows("__IL_Partner_Adresse"))
    End Sub
End Class
