Imports System.IO
Imports System.Reflection
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The jobs of WordLib as the host runs them, against PostgreSQL behind the SQL Server stand-in
''' and the Excel stand-in on Xvfb. Each test has its own document of tests/seed.sql.
''' </summary>
Public Class WordLibTests
    Private ReadOnly Messages As New List(Of String)
    Private WithEvents Answerer As New Timer With {.Interval = 100, .Enabled = True}

    ''' <summary>Answers each message box as the user would, and keeps its text.</summary>
    Private Sub Answerer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Answerer.Tick
        For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) x.GetType().Name = "MessageBoxForm").ToList()
            Messages.Add(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
            f.Close()
        Next
    End Sub

    Private Sub Pump(ByVal done As Func(Of Boolean), Optional ByVal seconds As Integer = 20)
        Dim deadline = Now.AddSeconds(seconds)
        Do Until done() OrElse Now > deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    Private Function Sql(ByVal query As String) As String
        Dim p = Process.Start(New ProcessStartInfo("psql", "-h 127.0.0.1 -U edoka -d edoka -tAc """ & query & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim result = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return result.Trim()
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
    ''' seconds newer than when Excel opened it, then closes the workbook (Ctrl+W).
    ''' </summary>
    Private Sub Edit(ByVal id As String, ByVal seconds As Double, Optional ByVal whileOpen As Action(Of WordLib) = Nothing)
        Dim w As New WordLib With {.DokumentID = id, .Dokumenttypnr = 1}
        Dim finished = False
        AddHandler w.OfficeFinished, Sub() finished = True
        Dim tmp = Path.Combine(Path.GetTempPath(), id & ".xlsx")
        w.Open_Excel(tmp, id)
        Dim opened = File.GetLastWriteTime(tmp)
        File.WriteAllText(tmp, "changed")
        File.SetLastWriteTime(tmp, opened.AddSeconds(seconds))
        whileOpen?.Invoke(w)
        Dim window = Application.OpenForms.Cast(Of Form).Single(Function(f) f.Text = "Microsoft Excel - " & id & ".xlsx")
        Pump(Function() finished, 2)
        Assert.False(finished)
        window.Close()
        Pump(Function() finished)
        Assert.True(finished)
        Assert.False(File.Exists(tmp))
        Assert.False(Installed("Edoka_1"))
    End Sub

    <Fact>
    Public Sub Job1_ChangedSpreadsheetIsSavedAndLockedWhileOpen()
        Edit("D1", 3.1, Sub(w) Assert.True(Installed("Edoka_1")))
        Assert.Equal("changed", Sql("SELECT convert_from(inhalt, 'UTF8') FROM dbo.dokumentinhalt WHERE dokumentid = 'D1'"))
        Assert.Equal("t", Sql("SELECT mutiert_am > now() - interval '1 minute' FROM dbo.dokument WHERE dokumentid = 'D1'"))
        Assert.Equal({"Das Dokument wurde erfolgreich gespeichert."}, Messages)
    End Sub
End Class
