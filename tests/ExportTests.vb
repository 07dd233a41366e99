Imports Microsoft.Data.Sqlite
Imports Mellaria.SAF.SAFCompNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFHost

''' <summary>
''' Runs the plug-in as the host stand-in joins it, on a database made from stubs/schema.sql and
''' the rows below, answering the host's questions through standard input.
''' </summary>
Public Class ExportTests
    Implements IDisposable

    ' Declaration 1, in reference currency; PUIT is the material category, RAIE the cutting-right one.
    Private Const Rows As String = "
INSERT INTO GRCOMPANY (ID, Name, REGNO, TAXOFFICECODE, Country) VALUES (1, 'Metsaühistu Põõsas OÜ', '10000001', '', 'EE'),
  (2, 'Saeveski AS', '20000002', 'FI', 'SE'), (3, 'Puuladu SIA', '30000003', '', 'LV'), (4, 'Muu nimi', '40000004', '', '');
INSERT INTO SAFOPTION VALUES (1, 'Owner', '1');
INSERT INTO GRCURRENCY VALUES (1, 'EUR');
INSERT INTO GRARTICLECAT VALUES (1, 'PUIT'), (2, 'RAIE'), (3, 'MUU');
INSERT INTO GRARTICLECATREL (IDGRARTICLE, IDGRARTICLECAT) VALUES (10, 1), (20, 2), (30, 3);
INSERT INTO vpinvoicesmadeout VALUES (1, '2026-05-31', 'r');
INSERT INTO SDINVOICE (ID, Dealdate, CompanyName, IDGRCURRENCY, TotalAmountRef, TotalAmountBase, Explanation) VALUES
  (101, '2026-04-15', '', 1, 120, 1200, ''), (102, '2026-04-20', '', 1, 50, 500, ''),
  (103, '2026-05-02', 'Puu & <Saag> AS', 1, 70, 700, ''), (104, '2026-05-10', '', 1, 300, 3000, '4711');
INSERT INTO SDINVOICEROW (IDSDINVOICE, IDGRARTICLE, Quantity) VALUES (101, 10, 12), (101, 10, 8), (102, 10, 5), (103, 10, 7), (104, 20, 150);
INSERT INTO PDINVOICE (ID, Dealdate, CompanyName, IDGRCURRENCY, TotalAmountRef, TotalAmountBase, Explanation) VALUES
  (201, '2026-04-03', '', 1, 80, 800, ''), (202, '2026-06-11', '', 1, 250, 2500, 'kask');
INSERT INTO PDINVOICEROW (IDPDINVOICE, IDGRARTICLE, Quantity) VALUES (201, 10, 40), (202, 20, 90);
INSERT INTO GDTAX (IDGDOCUMENT, TaxAmountRef, TaxAmountBase) VALUES (101, 24, 240), (102, 10, 100), (103, 14, 140), (104, 60, 600), (201, 16, 160), (202, 50, 500);
INSERT INTO vpimadeoutdoc (idvpinvoicesmadeout, IDGRCOMPANY, IDGDOCUMENT, SourceDocNo) VALUES
  (1, 2, 101, 'A-101'), (1, 3, 102, 'A-102'), (1, 4, 103, 'A-103'), (1, 2, 104, 'A-104'), (1, 3, 201, 'O-201'), (1, 2, 202, 'O-202');"

    ''' <summary>
    ''' Answers the two category prompts of the plug-in's InputBox, one line each. The console
    ''' callback reads every parameter in turn and takes an empty line or the end of input as
    ''' cancel, so both lines must be there for an export to run.
    ''' </summary>
    Private Const Categories As String = "PUIT" & vbLf & "RAIE" & vbLf

    ''' <summary>
    ''' Each test instance gets its own random temp folder, so the database, the output and the .err
    ''' logs of one test never meet another's; Dispose removes the folder with everything in it.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly Database As String = Path.Combine(Folder, "test.db")
    Private ReadOnly OutFile As String = Path.Combine(Folder, "out.xml")

    Public Sub New()
        Directory.CreateDirectory(Folder)
        ' The schema and the rows run together in one command, so schema.sql has to be copied next
        ' to the test assembly.
        Sql(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")) & Rows)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    Private Sub Sql(Text As String)
        ' SQLite creates the database file on the first open, and each call uses a fresh
        ' connection that is closed again before the host opens its own.
        Using Connection As New SqliteConnection("Data Source=" & Database), Command = Connection.CreateCommand()
            Connection.Open()
            Command.CommandText = Text
            Command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Runs the host on declaration 1 with Input as standard input; gives what it printed.</summary>
    Private Function Host(Input As String, Optional FileName As String = Nothing, Optional User As String = "1") As String
        ' ConsoleCallback reads its answers with Console.ReadLine, so Input is used line by line
        ' in the order the questions come: the overwrite question only when the file exists, then
        ' the categories, then the partner warning.
        Dim Output As New StringWriter()
        Console.SetIn(New StringReader(Input))
        Console.SetOut(Output)
        ' Main returns 0 whenever SetOptions succeeds, whatever ExportData then does, so the
        ' checks on the outcome read the file, the log or the printed text.
        Assert.Equal(0, Program.Main({Database, "1", If(FileName, OutFile), User}))
        Return Output.ToString()
    End Function

    ''' <summary>Each transaction of a section as its values joined by "|".</summary>
    Private Function Section(Name As String, Optional FileName As String = Nothing) As String()
        ' Gives one string per child element of the section, its values in document order; for
        ' example, the first MMM row shows quantity 20, the sum of invoice 101's rows of 12 and 8.
        Return XDocument.Parse(File.ReadAllText(If(FileName, OutFile))).Root.Element(Name).Elements().Select(Function(Row) String.Join("|", Row.Elements().Select(Function(Value) Value.Value))).ToArray()
    End Function

    <Fact>
    Public Sub ExportWritesEachInvoiceInItsSection()
        Dim Output = Host(Categories)

        ' A file written as UTF-8 starts with the byte order mark.
        Assert.Equal(New Byte() {&HEF, &HBB, &HBF}, File.ReadAllBytes(OutFile).Take(3))
        Dim Root = XDocument.Parse(File.ReadAllText(OutFile)).Root
        ' The declarant code is company 1's REGNO, the company the Owner option names for user 1,
        ' and the end month 5 gives quarter 2.
        Assert.Equal({"2026", "2", "10000001", "Metsaühistu Põõsas OÜ"}, {"Aasta", "Kvartal", "Deklarandi_kood", "Kommentaar"}.Select(Function(Name) Root.Element(Name).Value))
        ' The country comes from TAXOFFICECODE where there is one (FI rather than SE), else from
        ' Country, and company 4 has neither, giving EE; the name of invoice 103 is its own
        ' CompanyName and not the company's.
        Assert.Equal({"20000002|Saeveski AS|FI|2026-04-15|A-101|20|120|24", "30000003|Puuladu SIA|LV|2026-04-20|A-102|5|50|10",
                      "40000004|Puu & <Saag> AS|EE|2026-05-02|A-103|7|70|14"}, Section("MMM"))
        Assert.Equal({"30000003|Puuladu SIA|2026-04-03|O-201|40|80|16"}, Section("MMO"))
        Assert.Equal({"20000002|Saeveski AS|2026-05-10|A-104|150|300|60|4711"}, Section("ROM"))
        Assert.Equal({"20000002|Saeveski AS|2026-06-11|O-202|90|250|50|0"}, Section("ROO"))
        ' Ampersand and angle brackets are escaped in the raw file, while Section shows the
        ' parsed, unescaped value.
        Assert.Contains("Puu &amp; &lt;Saag&gt; AS", File.ReadAllText(OutFile))
        Assert.Contains(UIStrings.SStr(UIStrings.safStrings.msg_ExSuccess), Output)
    End Sub

    <Fact>
    Public Sub AmountsComeFromBaseTotalsOutsideReferenceCurrency()
        ' With mode 'b' the amounts of O-201 are the base totals 800 and 160 instead of the
        ' reference totals 80 and 16.
        Sql("UPDATE vpinvoicesmadeout SET currencymode = 'b'")
        Host(Categories)
        Assert.Equal("30000003|Puuladu SIA|2026-04-03|O-201|40|800|160", Section("MMO").Single())
    End Sub

    <Fact>
    Public Sub QuarterFollowsTheMonthOfTheDeclarationsEnd()
        ' Each entry is "month-day|expected quarter"; the first day of July checks that a
        ' quarter's first day falls in that quarter.
        For Each Quarter In {"03-31|1", "07-01|3", "12-31|4"}
            Sql("UPDATE vpinvoicesmadeout SET DOCENDDATE = '2026-" & Quarter.Split("|"c)(0) & "'")
            Host(Categories)
            Assert.Equal(Quarter.Split("|"c)(1), XDocument.Parse(File.ReadAllText(OutFile)).Root.Element("Kvartal").Value)
            ' Deleting the file keeps the next run from getting the overwrite question, which
            ' would read a category line as its answer.
            File.Delete(OutFile)
        Next
    End Sub

    <Fact>
    Public Sub ExistingFileIsReplacedOnlyWhenAnsweredYes()
        File.WriteAllText(OutFile, "old")
        ' The overwrite answer comes before the category lines; "n" leaves the old content in
        ' place.
        Host("n" & vbLf & Categories)
        Assert.Equal("old", File.ReadAllText(OutFile))

        Host("y" & vbLf & Categories)
        Assert.StartsWith("<?xml", File.ReadAllText(OutFile))
    End Sub

    <Fact>
    Public Sub CategoriesAreChosenFromGRARTICLECATAndCancelWritesNothing()
        ' With only one line, the second prompt reads the end of input and the run is cancelled;
        ' the prompts list all three GRARTICLECAT codes as choices.
        Dim Output = Host("PUIT" & vbLf)
        Assert.Contains("Metsamaterjal (PUIT, RAIE, MUU)", Output)
        Assert.Contains("Raieõigus (PUIT, RAIE, MUU)", Output)
        Assert.False(File.Exists(OutFile))
    End Sub

    <Fact>
    Public Sub CategoriesWithoutInvoicesGiveNoData()
        ' MUU covers only article 30, which no invoice row uses, so there is nothing to export and
        ' no file.
        Dim Output = Host("MUU" & vbLf & "MUU" & vbLf)
        Assert.Contains(UIStrings.SStr(UIStrings.safStrings.msg_DontExist), Output)
        Assert.False(File.Exists(OutFile))
    End Sub

    <Fact>
    Public Sub PartnersWithoutRegistryCodeAreLoggedShownAndLeftOutWhenAccepted()
        ' Company 5 has no REGNO, and its invoice 105 is what triggers the warning and the log
        ' line.
        Sql("INSERT INTO GRCOMPANY (ID, Name) VALUES (5, 'Tundmatu');
             INSERT INTO SDINVOICE (ID, Dealdate, IDGRCURRENCY) VALUES (105, '2026-04-30', 1);
             INSERT INTO SDINVOICEROW (IDSDINVOICE, IDGRARTICLE, Quantity) VALUES (105, 10, 1);
             INSERT INTO GDTAX (IDGDOCUMENT) VALUES (105);
             INSERT INTO vpimadeoutdoc (idvpinvoicesmadeout, IDGRCOMPANY, IDGDOCUMENT, SourceDocNo) VALUES (1, 5, 105, 'A-105');")
        ' A name with a backslash gets ".xml"; the log keeps the name as given.
        Dim Name = Path.Combine(Folder, "q2\2026")
        Dim Shown As New List(Of String)
        ' The messages dialog runs modally on the test thread, so a WinForms timer, ticking in
        ' that dialog's message loop, records its text and closes it.
        Dim Closer As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler Closer.Tick, Sub()
                                    For Each Dialog In Windows.Forms.Application.OpenForms.OfType(Of frmImpMessagesBase)().ToList()
                                        Shown.Add(Dialog.Messages)
                                        Dialog.Close()
                                    Next
                                End Sub
        Closer.Start()

        ' The final "y" accepts the warning, and the three transactions of the partners that have
        ' a code are still written.
        Host(Categories & "y" & vbLf, Name)
        Assert.Equal(3, Section("MMM", Name & ".xml").Length)
        File.Delete(Name & ".xml")
        ' Answering "n" writes no file, yet the log gets the partner line again, so it holds it
        ' twice.
        Host(Categories & "n" & vbLf, Name)
        Closer.Dispose()

        Assert.False(File.Exists(Name & ".xml"))
        Dim Partner = UIStrings.SStr(22, "Tundmatu")
        Assert.Equal(2, File.ReadAllLines(Name & ".err").Count(Function(Line) Line = Partner))
        Assert.Equal({Partner, Partner}, Shown.Select(Function(Messages) Messages.Trim()))
    End Sub

    <Fact>
    Public Sub FailureIsShownAndLoggedAndWritesNothing()
        ' User 2 has no Owner row in SAFOPTION, so the export fails; the log opens with a header
        ' line, and its next line is also printed.
        Dim Output = Host(Categories, User:="2")
        Assert.False(File.Exists(OutFile))
        Dim Logged = File.ReadAllLines(OutFile & ".err")
        Assert.StartsWith("****** Errors", Logged(0))
        Assert.Contains(Logged(1), Output)

        ' A locked output file fails the write, which is shown and logged instead of success.
        Using Lock = File.Create(OutFile)
            Output = Host("y" & vbLf & Categories)
        End Using
        Assert.DoesNotContain(UIStrings.SStr(UIStrings.safStrings.msg_ExSuccess), Output)
        ' The log is appended to, so it now holds two error headers.
        Assert.Equal(2, File.ReadAllLines(OutFile & ".err").Count(Function(Line) Line.StartsWith("****** Errors")))

        ' In a missing folder neither the file nor its log can be written; the failure is still shown.
        Output = Host(Categories, Path.Combine(Folder, "missing", "out.xml"))
        Assert.Contains(Path.Combine(Folder, "missing"), Output)
    End Sub

    <Fact>
    Public Sub SetOptionsGivesTheFileMaskForARecord()
        Dim Plugin As ISAFImportExportNET = New SAFMetsaTeatisXMLExp()
        ' The defaults are there before any SetOptions, and a call without a record returns False.
        Assert.Equal({"Metsateatis XML (*.xml)|*.XML", "Normal", "Ask"}, {"FileMask", "Mode", "ErrResponse"}.Select(Function(Name) SAFServFunctions.ParamsValue(Plugin.Properties, Name)))
        Assert.False(Plugin.SetOptions(Nothing, Nothing))

        ' Clearing the mask shows that SetOptions sets it again from string 1.
        SAFServFunctions.ParamsValue(Plugin.Properties, "FileMask") = ""
        Dim Declaration = New SAFConnect(Database, 1).Parent.InitObject("vpinvoicesmadeout", "", "", "", SAFRecordSetType.SAFRecordSetPermanent)
        Assert.True(Plugin.SetOptions(Declaration, 1))
        Assert.Equal("Metsateatis XML (*.xml)|*.XML", SAFServFunctions.ParamsValue(Plugin.Properties, "FileMask"))
    End Sub

End Class
