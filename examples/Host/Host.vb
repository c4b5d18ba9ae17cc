Imports System.IO
Imports Plugin_FiVo

''' <summary>
''' The host program's part, nothing more: Host DOKUMENTID DOKUMENTTYPNR opens the document in
''' Excel from a temporary file and ends when the plug-in reports it finished.
''' </summary>
Module Host
    Sub Main(ByVal args() As String)
        Dim w As New WordLib With {.DokumentID = args(0), .Dokumenttypnr = CLng(args(1))}
        AddHandler w.OfficeFinished, Sub() Application.ExitThread()
        w.Open_Excel(Path.Combine(Path.GetTempPath(), args(0) & ".xlsx"), args(0))
        If Globals.Words.Count > 0 Then Application.Run()
    End Sub
End Module
