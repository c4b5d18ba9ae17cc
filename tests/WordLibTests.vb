Imports System.IO
Imports System.Reflection
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The jobs of WordLib as the host runs them, against PostgreSQL behind the SQL Server stand-in
''' and the Excel stand-in on Xvfb. Each test has its own document of tests/seed.sql.
''' </summary>
Public Class WordLibTests
    Implements IDisposable
    ''' <summary>
    ''' Texts of the message boxes the Answerer closed, in order; tests compare the whole list, and
    ''' xUnit makes a new instance per test, so each starts empty.
    ''' </summary>
    Private ReadOnly Messages As New List(Of String)
    ''' <summary>
    ''' A Windows Forms timer ticks only while this thread pumps messages, as in Pump or inside a
    ''' message box's own modal loop.
    ''' </summary>
    Private WithEvents Answerer As New Timer With {.Interval = 100, .Enabled = True}

    ''' <summary>Answers each message box as the user would, and keeps its text.</summary>
    Private Sub Answerer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Answerer.Tick
        ' Boxes are found by form type name and their text is read from the private msgbox_text
        ' field by reflection; ToList copies the matches first because closing a form changes
        ' OpenForms.
        For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) x.GetType().Name = "MessageBoxForm").ToList()
            Messages.Add(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
            f.Close()
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Answerer.Dispose()
    End Sub

    ''' <summary>
    ''' Returns quietly on timeout, so callers assert afterwards; with Function() False it simply
    ''' pumps for the whole time, e.g. one second.
    ''' </summary>
    Private Sub Pump(ByVal done As Func(Of Boolean), Optional ByVal seconds As Integer = 20)
        Dim deadline = Now.AddSeconds(seconds)
        Do Until done() OrElse Now > deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>Runs query through psql, with :'id' standing for the document id.</summary>
    Private Function Sql(ByVal query As String, ByVal id As String) As String
        ' -tA prints bare unaligned values, and -v id sets the variable that :'id' expands to as a
        ' quoted literal; the query goes in on standard input.
        Dim p = Process.Start(New ProcessStartInfo("psql", "-h 127.0.0.1 -U edoka -d edoka -tA -v id=" & id) With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
        p.StandardInput.WriteLine(query)
        p.StandardInput.Close()
        ' Output is read to the end before WaitForExit so a full pipe cannot stall psql.
        Dim result = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return result.Trim()
    End Function

    ''' <summary>The stored content, and whether the modification date was set just now.</summary>
    Private Function Dokument(ByVal id As String) As String
        ' PostgreSQL turns the boolean into true or false when concatenating, giving e.g.
        ' changed|true for content written and dated within the last minute.
        Return Sql("SELECT convert_from(inhalt, 'UTF8') || '|' || (mutiert_am > now() - interval '1 minute') FROM dbo.dokumentinhalt JOIN dbo.dokument USING (dokumentid) WHERE dokumentid = :'id'", id)
    End Function

    Private Function Installed(ByVal addIn As String) As Boolean
        Try
            Return New Excel.Application().AddIns(addIn).Installed
        Catch ex As KeyNotFoundException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens document id as the host does; the user writes the file, which ends up the given
    ''' seconds newer than when Excel opened it, then closes the workbook window.
    ''' </summary>
    Private Sub Edit(ByVal id As String, ByVal seconds As Double, Optional ByVal whileOpen As Action(Of WordLib) = Nothing)
        Dim w As New WordLib With {.DokumentID = id, .Dokumenttypnr = 1}
        Dim finished = False
        AddHandler w.OfficeFinished, Sub() finished = True
        Dim tmp = Path.Combine(Path.GetTempPath(), id & ".xlsx")
        w.Open_Excel(tmp, id)
        ' The write time is set relative to the time at opening: the tests show 3.1 seconds newer
        ' being saved and 2.9 seconds being discarded.
        Dim opened = File.GetLastWriteTime(tmp)
        File.WriteAllText(tmp, "changed")
        File.SetLastWriteTime(tmp, opened.AddSeconds(seconds))
        whileOpen?.Invoke(w)
        Dim window = Application.OpenForms.Cast(Of Form).Single(Function(f) f.Text = "Microsoft Excel - " & id & ".xlsx")
        ' Two seconds of pumping prove OfficeFinished is not raised while the window is still
        ' open.
        Pump(Function() finished, 2)
        Assert.False(finished)
        window.Close()
        Pump(Function() finished)
        Assert.True(finished)
        ' After the workbook is closed, the temporary file must be gone and Edoka_1, the add-in of
        ' type 1, uninstalled.
        Assert.False(File.Exists(tmp))
        Assert.False(Installed("Edoka_1"))
    End Sub

    <Fact>
    Public Sub OpenExcel_ChangedSpreadsheetIsSavedAndLockedWhileOpen()
        ' 3.1 seconds newer is kept: the content becomes changed with a fresh date, and Edoka_1 is
        ' installed while the workbook is open.
        Edit("D1", 3.1, Sub(w) Assert.True(Installed("Edoka_1")))
        Assert.Equal("changed|true", Dokument("D1"))
        Assert.Equal({"Das Dokument wurde erfolgreich gespeichert."}, Messages)
    End Sub

    <Fact>
    Public Sub OpenExcel_UnchangedSpreadsheetIsDiscarded()
        Edit("D2", 2.9)
        Assert.Equal("original|false", Dokument("D2"))
        Assert.Equal({"Das Dokument wurde nicht gespeichert."}, Messages)
    End Sub

    <Fact>
    Public Sub Bldokument_SavesAnUnchangedSpreadsheet()
        ' With bldokument set, even an unchanged write time is saved.
        Edit("D3", 0, Sub(w) w.bldokument = True)
        Assert.Equal("changed|true", Dokument("D3"))
    End Sub

    <Fact>
    Public Sub OpenExcel_UnknownDocumentOpensNothing()
        Dim tmp = Path.Combine(Path.GetTempPath(), "unknown.xlsx")
        ' Call is needed to invoke a method on a New expression as a statement; the second of
        ' pumping lets the Answerer close the error box.
        Call New WordLib().Open_Excel(tmp, "unknown")
        Pump(Function() False, 1)
        Assert.Equal({"Dokument kann nicht geladen werden."}, Messages)
        Assert.False(File.Exists(tmp))
        Assert.Empty(Application.OpenForms)
        Assert.Equal(0, Globals.Words.Count)
    End Sub

    <Fact>
    Public Sub SaveDocTemp_StoresTheFileAndDeletesIt()
        Dim tmp = Path.GetTempFileName()
        File.WriteAllText(tmp, "saved")
        Dim w As New WordLib With {.DokumentID = "D4"}
        w.Save_Doc_Temp(tmp)
        ' The content is stored, but the modification date is left as seeded.
        Assert.Equal("saved|false", Dokument("D4"))
        Assert.False(File.Exists(tmp))
    End Sub

    <Fact>
    Public Sub SaveData_StoresAndRestoreDataDiscards()
        Dim w As New WordLib With {.DokumentID = "D5", .Dokumentfilename = Path.GetTempFileName()}
        File.WriteAllText(w.Dokumentfilename, "saved")
        w.Save_Data()
        Assert.Equal("saved|true", Dokument("D5"))
        Assert.False(File.Exists(w.Dokumentfilename))
        ' Content written after Save_Data never reaches the database; Restore_Data leaves the
        ' stored content as saved and deletes the file.
        File.WriteAllText(w.Dokumentfilename, "discarded")
        w.Restore_Data()
        Assert.Equal("saved|true", Dokument("D5"))
        Assert.False(File.Exists(w.Dokumentfilename))
    End Sub

    <Fact>
    Public Sub FileWatcher_ForgetsEarlierWrites()
        ' Calling FileWatcher after the write makes the 10-second newer time count as unchanged,
        ' so nothing is saved.
        Edit("D6", 10, Sub(w) w.FileWatcher())
        Assert.Equal("original|false", Dokument("D6"))
    End Sub

    Private Sub Restore(ByVal id As String, ByVal rows As Integer, Optional ByVal createDoc As Boolean = False, Optional ByVal failAt As Integer = 0)
        ' The history status is 10 times the number in the id plus 1, e.g. D7 gives 71 and D10
        ' gives 101.
        Dim w As New WordLib With {.DokumentID = id, .CreateDoc = createDoc, .save_historystatus = 10 * Val(id.Substring(1)) + 1}
        w.Save_Dokumentwerte = New DataTable
        ' Columns added by name alone are String columns, so every value is passed as text.
        For Each c In {"dokumentid", "dokumentinfonr", "inhalt", "mutiert_am", "mutierer", "aktiv"}
            w.Save_Dokumentwerte.Columns.Add(c)
        Next
        For i = 1 To rows
            ' Row i holds alt i, the date 2019-05-0i and mutierer 7; aktiv is 0 except at failAt,
            ' where DBNull makes that row fail.
            w.Save_Dokumentwerte.Rows.Add(id, i, "alt" & i, "2019-05-0" & i, 7, If(i = failAt, DBNull.Value, 0))
        Next
        w.Restore_Datasets()
        Pump(Function() False, 1)
    End Sub

    Private Function State(ByVal id As String) As String
        Return Sql("SELECT string_agg(dokumentinfonr || ':' || inhalt || ':' || mutiert_am || ':' || mutierer || ':' || aktiv, ' ' ORDER BY dokumentinfonr) FROM dbo.dokumentwerte WHERE dokumentid = :'id'", id) & " | " &
               Sql("SELECT string_agg(statushistorynr::text, ' ' ORDER BY 1) FROM dbo.statushistory WHERE dokumentid = :'id'", id)
    End Function

    <Fact>
    Public Sub RestoreDatasets_WritesSavedValuesAndHistoryBack()
        Restore("D7", 2)
        ' Rows 1 and 2 are overwritten with the saved values, row 3 keeps its seeded values, and
        ' history 71 appears.
        Assert.Equal("1:alt1:2019-05-01 00:00:00:7:0 2:alt2:2019-05-02 00:00:00:7:0 3:geaendert:2021-01-01 00:00:00:9:1 | 71", State("D7"))
    End Sub

    <Fact>
    Public Sub RestoreDatasets_CreateDocRemovesValuesAndEmptyTableWritesNone()
        Restore("D8", 2, True)
        Assert.Equal(" | 81", State("D8"))
        Restore("D9", 0)
        Assert.Equal("1:geaendert:2021-01-01 00:00:00:9:1 2:geaendert:2021-01-01 00:00:00:9:1 3:geaendert:2021-01-01 00:00:00:9:1 | 91", State("D9"))
    End Sub

    <Fact>
    Public Sub RestoreDatasets_StopsAtTheFirstFailingRow()
        Restore("D10", 3, failAt:=2)
        ' Row 2 fails on its null aktiv, and row 3 is then not written although it is valid;
        ' exactly one message box, naming aktiv, is shown.
        Assert.Equal("1:alt1:2019-05-01 00:00:00:7:0 2:geaendert:2021-01-01 00:00:00:9:1 3:geaendert:2021-01-01 00:00:00:9:1 | 101 102 103", State("D10"))
        Assert.Contains("aktiv", Assert.Single(Messages))
        Restore("D10", 0)
        ' A second restore at status 101 leaves 101 as the only history entry.
        Assert.EndsWith("| 101", State("D10"))
    End Sub

    ''' <summary>Unlocks Excel, then locks it for a document of type typnr.</summary>
    Private Function Lock(ByVal typnr As Long) As WordLib
        Dim w As New WordLib With {.Dokumenttypnr = typnr}
        w.ResetFunctions_Excel()
        w.Disable_Enable_MenuFunctions_Excel(False)
        Return w
    End Function

    <Fact>
    Public Sub OfficeFreigebenAndResetFunctions_UnlockExcel()
        Lock(1).Office_Freigeben()
        Assert.False(Installed("Edoka_1"))
        Lock(1).ResetFunctions_Excel()
        Assert.False(Installed("Edoka_1"))
    End Sub

    <Fact>
    Public Sub DisableEnableMenuFunctions_LockFollowsDocumentTypeAndSettings()
        Dim w = Lock(2)
        ' The add-in installed follows the type number: type 2 installs Edoka_2 only.
        Assert.True(Installed("Edoka_2"))
        Assert.False(Installed("Edoka_1"))
        w.ResetFunctions_Excel()
        Dim settings = Path.Combine(Path.GetDirectoryName(GetType(WordLib).Assembly.Location), "FiVo_Param.xml")
        Dim original = File.ReadAllText(settings)
        Try
            ' Without the Edoka_2.xla entry in the settings, locking type 2 does not install
            ' Edoka_2.
            File.WriteAllText(settings, original.Replace("Edoka_2.xla", ""))
            w.Disable_Enable_MenuFunctions_Excel(False)
            Assert.False(Installed("Edoka_2"))
        Finally
            ' The shared settings file is restored even when the assertion fails, so later tests
            ' read the original.
            File.WriteAllText(settings, original)
        End Try
    End Sub
End Class
