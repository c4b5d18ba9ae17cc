' Loads a stored document from the database into a local file, opens it in a separate Excel
' instance through COM interop, and keeps watching it until the window closes. Open_Excel fetches
' and opens the workbook, then Control_Word and WATCHFILE record the file's last-write time,
' register the instance in Globals.Words and start the ApplicationFileWatcher. When the watcher
' raises DocumentClosed, Finishing compares the file's new last-write time with that baseline. It
' then either uploads the file and stamps the modification time (Save_Data) or just deletes the
' local copy (Restore_Data), and finally raises OfficeFinished. Each stage writes its own code
' into Errormessage, so after a swallowed exception the property holds the last stage that was
' reached.
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.IO

Public Class WordLib

    ''' <summary>
    ''' Finishing switches off this watcher's event raising once the document window has closed.
    ''' </summary>
    Private objWatcher As New FileSystemWatcher

    Private objResult As WaitForChangedResult

    ''' <summary>
    ''' Excel instance created by StartExcel; it is released by setting it to Nothing after the
    ''' workbooks are closed in Finishing.
    ''' </summary>
    Private WithEvents objExcel As Microsoft.Office.Interop.Excel.Application

    Private WithEvents docExcel As Microsoft.Office.Interop.Excel.Workbook

    ''' <summary>
    ''' Raises DocumentClosed, which Finishing handles; WATCHFILE gives it the bare file name and
    ''' the application type before Start.
    ''' </summary>
    Private WithEvents WordWatch As New ApplicationFileWatcher


    Private dokudata As New edokadb.clsMyDokumentDaten
    Private Dokumentdaten As DataTable
    ''' <summary>
    ''' Filled by Handle_Excel_2010 from Dokumenttypnr to decide which Excel add-in to load.
    ''' </summary>
    Private Dokumenttyp As New edokadb.clsDokumenttyp
    Private Office_Vorlage As New edokadb.clsOffice_vorlage

    Private isactiv As Boolean
    Private Dokument_To_Create As String
    Private Dokument_To_Save As String
    Private Dokument_Temp As String
    Private Cursor_Positionieren As Boolean
    Private IsProtected As Boolean
    Private inEditMode As Boolean
    Private timerloop As Integer
    Private Word_Active As Boolean

    'Dokumentdetails
    Private m_DokumentID As String
    Private m_dokumentidbr As String
    Private m_DokumentTypnr As Long
    Private m_DokumentFilename As String
    Private m_DokumentDatum As Date
    Private m_Dokumentname As String
    Private m_CreateDoc As Boolean
    Private m_document_saved As Boolean
    Private CheckDokumentname As String
    Private WordnewInstance As Boolean
    Private m_sKopyDokID As String = ""
    Private OhneIDV As Boolean = False
    Public IsPDF As Boolean = False
    Public IsPDFForm As Boolean = False

    Private Excel_Dokument As Boolean

    'Properties
    'Allgemein
    Public Save_Dokument As New DataTable
    Public Save_Notizen As New DataTable
    Public Save_ColdIndex As DataTable
    ''' <summary>
    ''' Source rows for Restore_Dokumentwerte; each row needs the columns dokumentid,
    ''' dokumentinfonr, inhalt, mutiert_am, mutierer and aktiv.
    ''' </summary>
    Public Save_Dokumentwerte As DataTable
    Public Save_Dokumentzuordnungen As DataTable
    Public Save_Dokumentinfomeldungen As DataTable
    Public Save_DokumentFunktionen As DataTable
    ''' <summary>
    ''' History number passed to Restore_Statushistory.
    ''' </summary>
    Public save_historystatus As Integer

    Public save_dokumentersetzen As DataTable

    Public save_dokumentcoldindex As DataTable

    'Business Line
    Public Save_Dokumentbr As New DataTable
    Public Save_Notizenbr As New DataTable
    Public Save_ColdIndexbr As DataTable
    Public Save_Dokumentwertebr As DataTable
    Public Save_Dokumentzuordnungenbr As DataTable
    Public Save_Dokumentinfomeldungenbr As DataTable
    Public Save_DokumentFunktionenbr As DataTable
    Public save_historystatusbr As Integer

    Public save_dokumentersetzenbr As DataTable

    Public save_dokumentcoldindexbr As DataTable


    Public Dokumentcoldindex_Changed As Boolean
    Public Dokumentcoldindex_changedbr As Boolean
    Public dokumentcoldindex_status As String
    Public dokumentcoldindex_statusbr As String

    Public dokumentid_changed As Boolean
    Public dokumentid_changedbr As Boolean
    Public dokumentidalt As String
    Public dokumentidaltbr As String

    Public Ersetzte_Dokumente_Reaktivieren As Boolean
    Public Ersetzte_Dokumente_Reaktivierenbr As Boolean

    Public txtBemerkung_Verantwortlicher As String
    Public save_verantwortlicher As Integer

    Public save_stv As Integer


    ''' <summary>
    ''' Last-write time of the local file taken when watching starts (or again in FileWatcher);
    ''' Finishing treats the document as changed only if the file is more than two seconds newer
    ''' than this.
    ''' </summary>
    Private Save_DateTime As Date
    ''' <summary>
    ''' When True, WATCHFILE takes no baseline time and Finishing deletes the local copy without
    ''' uploading anything.
    ''' </summary>
    Private DocReadonly As Boolean


    Private m_txtpartner As String
    Private m_txtdokumenttyp As String

    Public Property txtPartner() As String
        Get
            Return m_txtpartner
        End Get
        Set(ByVal value As String)
            m_txtpartner = value
        End Set
    End Property

    Public Property txtDokumenttyp() As String
        Get
            Return m_txtdokumenttyp
        End Get
        Set(ByVal value As String)
            m_txtdokumenttyp = value
        End Set
    End Property


    ''' <summary>
    ''' Raised at the end of Finishing on both the save path and the read-only path, but not when
    ''' Finishing returns early because the document is still active or the file no longer exists.
    ''' </summary>
    Public Event OfficeFinished()
    Public send_statusmessage As Boolean
    Private Finished As Boolean = False

    Private M_Errormessage As String

    Public Property Errormessage() As String
        Get
            Return M_Errormessage
        End Get
        Set(ByVal value As String)
            M_Errormessage = value
        End Set
    End Property


    Public Property Dokumenttypnr() As Long
        Get
            Return m_DokumentTypnr
        End Get
        Set(ByVal value As Long)
            m_DokumentTypnr = value
        End Set
    End Property
    Public Property Dokument_Saved() As Boolean
        Get
            Return m_document_saved
        End Get
        Set(ByVal value As Boolean)
            m_document_saved = value
        End Set
    End Property
    Public Property DokumentID As String
        Get
            Return m_DokumentID
        End Get
        Set(ByVal value As String)
            m_DokumentID = value
        End Set
    End Property
    Public Property Dokumentidbr As String
        Get
            Return m_dokumentidbr
        End Get
        Set(ByVal value As String)
            m_dokumentidbr = value
        End Set
    End Property
    Public Property DokumentName As String
        Get
            Return m_Dokumentname
        End Get
        Set(ByVal value As String)
            m_Dokumentname = value
        End Set
    End Property
    Public Property Dokumentfilename As String
        Get
            Return m_DokumentFilename
        End Get
        Set(ByVal value As String)
            m_DokumentFilename = value
        End Set
    End Property
    Public Property DokumentDatum As Date
        Get
            Return m_DokumentDatum
        End Get
        Set(ByVal value As Date)
            m_DokumentDatum = value
        End Set
    End Property
    Public Property CreateDoc As Boolean
        Get
            Return m_CreateDoc
        End Get
        Set(ByVal value As Boolean)
            m_CreateDoc = value
        End Set
    End Property


    ''' <summary>
    ''' Starts a new Excel process through its COM ProgID and hides it until a workbook is loaded;
    ''' the function returns no value.
    ''' </summary>
    Private Function StartExcel(Optional ByVal CurrentInstanz As Boolean = False)
        Try
            objExcel = CreateObject("Excel.Application")

        Catch ex As Exception
        Finally
            objExcel.Visible = False
        End Try
    End Function

    ''' <summary>
    ''' Get_From_DB writes the stored document for dokumentid to fname; only when that succeeds is
    ''' the workbook opened and watching started.
    ''' </summary>
    Public Sub Open_Excel(ByVal fname As String, ByVal dokumentid As String)
        StartExcel()
        Dim dm As New DocMgmt
        With dm
            ' On a failed download the user is told, the fresh Excel instance is quit and the
            ' method returns before any watching state is set.
            If Not .Get_From_DB(dokumentid, fname, "") Then
                MsgBox("Dokument kann nicht geladen werden.", MsgBoxStyle.Exclamation)
                objExcel.Quit()
                dm = Nothing
                Exit Sub
            End If
        End With
        inEditMode = True
        Excel_Dokument = True
        Dokumentfilename = fname
        ' The short pauses separate the download, the Open call and the read of ActiveWorkbook.
        Threading.Thread.Sleep(400)
        objExcel.Workbooks.Open(fname)
        Threading.Thread.Sleep(400)
        docExcel = objExcel.ActiveWorkbook
        objExcel.Visible = True
        Dokumentfilename = fname
        ' DokumentName holds the full path here; WATCHFILE reduces it to the bare file name, which
        ' then serves as the key in Globals.Words and the watcher's file name.
        DokumentName = fname
        Control_Word()
    End Sub


    ''' <summary>
    ''' Clears the saved flag and hands over to WATCHFILE; Open_Excel calls this only after the
    ''' workbook is open.
    ''' </summary>
    Private Sub Control_Word()
        Dokument_Saved = False
        WATCHFILE()
    End Sub

    ''' <summary>
    ''' Takes the baseline time, registers this instance, maximises Excel and loads the add-in, then
    ''' starts the watcher. Any exception is swallowed, so Errormessage (131, 132 or 133) shows how
    ''' far it got.
    ''' </summary>
    Private Function WATCHFILE()
        Try
            Errormessage = "131"
            If Not DocReadonly Then
                ' Finishing compares against this value to decide between uploading and discarding
                ' the file.
                Save_DateTime = File.GetLastWriteTime(Dokumentfilename)
            End If

            DokumentName = Globals.DivFnkt.ExtractFilename(DokumentName)
            ' Finishing removes the same key. When the collection becomes empty there, the add-ins
            ' are unloaded from Excel.
            Globals.Words.Add(Me, DokumentName)
            WordWatch.Filename = DokumentName

            If Excel_Dokument Then
                ' Application type 2 is the value this class gives the watcher for Excel
                ' documents.
                WordWatch.ApplicationType = 2
                objExcel.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMaximized
                objExcel.Visible = True
                ' False makes Handle_Excel_2010 install the add-in that matches the document type.
                Disable_Enable_MenuFunctions_Excel(False)

            End If

            Errormessage = "132"
            Word_Active = True
            WordWatch.Start()

            Errormessage = "133"
            Try
                Win32API.FindWindow(Nothing, WordWatch.WindowName)
            Catch ex As Exception

            End Try

        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Handles the watcher's close notification: confirms the document is really gone, stops
    ''' watching, saves or discards the local file, shuts Excel, restores the application window and
    ''' reports the result.
    ''' </summary>
    Private Sub Finishing() Handles WordWatch.DocumentClosed

        Errormessage = "134"
        objWatcher.EnableRaisingEvents = False
        Finished = True
        Threading.Thread.Sleep(100)
        ' Unless bldokument is set, a close report while the watcher still sees the document as
        ' active is ignored; the watcher keeps running, so a later close event can finish the
        ' work.
        If Not bldokument Then
            If WordWatch.doc_is_active Then
                Exit Sub
            End If
        End If
        WordWatch.Stopp()
        ' With no local file there is nothing to upload or delete, so the method returns without
        ' raising OfficeFinished.
        If Not File.Exists(Dokumentfilename) Then
            Exit Sub
        End If
        Threading.Thread.Sleep(400)
        If DocReadonly Then
            Delete_File()
        Else

            Errormessage = "135"
            Dim lastchanges As Date

            lastchanges = File.GetLastWriteTime(Dokumentfilename)
            Dim diffs As Integer

            ' Whole seconds between baseline and current write time. Example: baseline 10:00:00
            ' and file written at 10:00:05 gives 5, so the file is uploaded. A write at 10:00:01
            ' gives 1, which counts as unchanged, so the local copy is only deleted.
            diffs = DateDiff(DateInterval.Second, Save_DateTime, lastchanges)

            ' bldokument forces an upload even when the write time has not moved.
            If diffs > 2 Or bldokument Then

                Save_Data()

            Else

                Restore_Data()
            End If
            ' Closes every workbook and quits Excel; errors are ignored so that deregistration and
            ' the user message still run.
            Try
                Try
                    objExcel.Visible = True
                    objExcel.Workbooks.Close()
                    objExcel.Application.Quit()
                Catch ex As Exception

                End Try


                docExcel = Nothing
                objExcel = Nothing

            Catch ex As Exception

            End Try

            Errormessage = "138"
            Try
                Try
                    Globals.Words.Remove(DokumentName)
                    If Excel_Dokument Then


                        ' When the last watched document is closed, a new hidden Excel is started
                        ' only to uninstall the add-ins and is then quit again.
                        If Globals.Words.Count = 0 Then
                            StartExcel(True)
                            objExcel.Visible = False
                            Disable_Enable_MenuFunctions_Excel(True)
                            objExcel.Quit()
                            objExcel = Nothing

                        End If
                    End If
                Catch ex As Exception
                End Try
            Finally
                Try
                    Dim p As Process
                    Dim m_ProcessList() As Process
                    ' Looks up this application's own process to get its main window handle and
                    ' bring it back to the front before the result message is shown.
                    m_ProcessList = Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName())
                    For Each p In m_ProcessList
                        If p.Id = Process.GetCurrentProcess.Id Then
                            Globals.Apphandle = CInt(p.MainWindowHandle)
                        End If
                    Next
                    Win32API.SetActiveWindow(Globals.Apphandle)
                    Win32API.BringWindowToTop(Globals.Apphandle)
                    ' docsaved was set by Save_Data (True) or Restore_Data (False) earlier in this
                    ' method.
                    If docsaved Then
                        MsgBox("Das Dokument wurde erfolgreich gespeichert.", MsgBoxStyle.Information)
                    Else
                        MsgBox("Das Dokument wurde nicht gespeichert.", MsgBoxStyle.Exclamation)
                    End If
                Catch ex As Exception

                End Try
            End Try


            Errormessage = "139"
        End If
        RaiseEvent OfficeFinished()
    End Sub

    ''' <summary>
    ''' Resets the baseline to the file's current write time, so a later close counts only writes
    ''' made after this call as changes; returns no value.
    ''' </summary>
    Public Function FileWatcher()
        Errormessage = "140"
        Save_DateTime = File.GetLastWriteTime(Dokumentfilename)

    End Function

    ''' <summary>
    ''' FileSystemWatcher event handler: on a Changed event it shows the path and name and marks the
    ''' document as saved.
    ''' </summary>
    Private Sub filechange(ByVal source As Object, ByVal e As FileSystemEventArgs)
        Errormessage = "141"
        If e.ChangeType = WatcherChangeTypes.Changed Then
            MsgBox(e.FullPath + " " + e.Name)
            Dokument_Saved = True
        End If
    End Sub


    'Speichern der Dokumentwerte und Abbruch der Funktion Control_Word
    Public Function Save_Data()
        Errormessage = "142"
        docsaved = True
        WordWatch.Stopp()
        Threading.Thread.Sleep(500)
        Save_Doc()
        Threading.Thread.Sleep(500)
        Update_Dokumentdetails()

        Errormessage = "143"
    End Function

    ''' <summary>
    ''' Marks the document as not saved, stops the watcher and removes the local copy; the database
    ''' content stays as it was.
    ''' </summary>
    Public Function Restore_Data()
        docsaved = False
        Errormessage = "146"
        WordWatch.Stopp()
        Restore(2)

        Errormessage = "147"


    End Function

    ''' <summary>
    ''' Only deletes the local file; no database content is changed here.
    ''' </summary>
    Public Function Restore(ByVal typ As Integer)
        Delete_File()
    End Function

    ''' <summary>
    ''' Uploads the local file under DokumentID through DocMgmt and then deletes the local copy.
    ''' </summary>
    Public Function Save_Doc()
        Errormessage = "149"
        Dim dm As New DocMgmt

        dm.Save_To_DB(DokumentID, Dokumentfilename)
        dm = Nothing
        If Not Dokumentidbr = "" And CreateDoc Then

        End If
        If Not Save_Dokumentbr.Rows.Count = 0 Then

        End If
        Delete_File()

        Errormessage = "150"

    End Function

    ''' <summary>
    ''' Same upload as Save_Doc but for a caller-supplied path; File.Delete is called directly, so a
    ''' failed delete propagates, unlike Delete_File.
    ''' </summary>
    Public Function Save_Doc_Temp(ByVal Dokumentfile As String)
        Errormessage = "151"
        Dim dm As New DocMgmt

        dm.Save_To_DB(DokumentID, Dokumentfile)
        dm = Nothing


        File.Delete(Dokumentfile)
        Errormessage = "152"

    End Function

    ''' <summary>
    ''' Loads the document row by DokumentID, sets its mutation time to Now and writes it back. The
    ''' connection is closed in Finally even if SelectOne or Update throws, and the exception still
    ''' reaches the caller.
    ''' </summary>
    Public Function Update_Dokumentdetails()
        Errormessage = "155"
        Dim dd As New edokadb.clsDokument
        dd.cpMainConnectionProvider = Globals.conn
        Globals.conn.OpenConnection()
        Try
            dd.sDokumentid = DokumentID
            dd.SelectOne()
            dd.daMutiertam = Now
            dd.Update()
        Finally
            dd.Dispose()
            Globals.conn.CloseConnection(True)
        End Try
        Errormessage = "156"

    End Function

    ''' <summary>
    ''' Errors are swallowed, so a missing or locked file never stops the caller.
    ''' </summary>
    Public Function Delete_File()
        Errormessage = "157"
        Try
            File.Delete(Dokumentfilename)

        Catch ex As Exception

        End Try
        Errormessage = "158"

    End Function


    ''' <summary>
    ''' Replays the saved document values and then the saved status history. The first failure skips
    ''' the remaining step and is swallowed here, after the inner method has already shown its
    ''' message box.
    ''' </summary>
    Public Sub Restore_Datasets()
        Errormessage = "159"


        Try

            Restore_Dokumentwerte(Save_Dokumentwerte, DokumentID)


            Restore_Statushistory(save_historystatus, DokumentID)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The connection is opened once before branching and closed in each branch. With CreateDoc a
    ''' single call with fnkt 2 and blank values is made for the id; otherwise each saved row is
    ''' sent back with fnkt 1.
    ''' </summary>
    Private Sub Restore_Dokumentwerte(ByVal SAVE_DOKUMENTWERTE As DataTable, ByVal dokumentid As String)

        Errormessage = "167"

        Dim SCORowCounter As Integer

        Dim scom As New SqlClient.SqlCommand
        scom.CommandText = "dbo.SP_Restore_Dokumentwerte"
        scom.CommandType = CommandType.StoredProcedure
        scom.Connection = Globals.conn.scoDBConnection
        scom.Connection.Open()


        If CreateDoc Then
            Try

                scom.Parameters.Clear()
                ' Of the constructor's arguments (name, type, size, direction, nullable,
                ' precision, scale, source column, row version, value), only the name, type, size
                ' and value matter for a stored-procedure input.
                scom.Parameters.Add(New SqlClient.SqlParameter("@dokumentid", SqlDbType.VarChar, 22, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, dokumentid))
                scom.Parameters.Add(New SqlClient.SqlParameter("@dokumentinfonr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 0))
                scom.Parameters.Add(New SqlClient.SqlParameter("@value", SqlDbType.VarChar, 1024, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, ""))
                scom.Parameters.Add(New SqlClient.SqlParameter("@mutiertam", SqlDbType.DateTime, 8, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, Now))
                scom.Parameters.Add(New SqlClient.SqlParameter("@mutierer", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 0))
                scom.Parameters.Add(New SqlClient.SqlParameter("@aktiv", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 0))
                scom.Parameters.Add(New SqlClient.SqlParameter("@fnkt", SqlDbType.Int, 1024, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 2))
                scom.ExecuteNonQuery()

            Catch ex As Exception
                MsgBox(ex.Message)

                Throw New Exception("Restore Coldindex - Delete::" + scom.CommandText + "::Error occured." + ex.Message, ex)
            Finally
                scom.Connection.Close()
                scom.Dispose()
            End Try

        Else

            Errormessage = "168"

            ' An empty table makes no procedure calls and only closes the connection.
            For SCORowCounter = 0 To SAVE_DOKUMENTWERTE.Rows.Count - 1
                Try
                    scom.Parameters.Clear()


                    ' A missing column in the saved table raises an exception here, which the
                    ' Catch below wraps and rethrows.
                    scom.Parameters.Add(New SqlClient.SqlParameter("@dokumentid", SqlDbType.VarChar, 22, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, SAVE_DOKUMENTWERTE.Rows(SCORowCounter).Item("dokumentid")))
                    scom.Parameters.Add(New SqlClient.SqlParameter("@dokumentinfonr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, SAVE_DOKUMENTWERTE.Rows(SCORowCounter).Item("dokumentinfonr")))

                    scom.Parameters.Add(New SqlClient.SqlParameter("@value", SqlDbType.VarChar, 1024, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, SAVE_DOKUMENTWERTE.Rows(SCORowCounter).Item("inhalt")))
                    scom.Parameters.Add(New SqlClient.SqlParameter("@mutiertam", SqlDbType.DateTime, 8, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, SAVE_DOKUMENTWERTE.Rows(SCORowCounter).Item("mutiert_am")))
                    scom.Parameters.Add(New SqlClient.SqlParameter("@mutierer", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, SAVE_DOKUMENTWERTE.Rows(SCORowCounter).Item("mutierer")))
                    scom.Parameters.Add(New SqlClient.SqlParameter("@aktiv", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, SAVE_DOKUMENTWERTE.Rows(SCORowCounter).Item("aktiv")))
                    scom.Parameters.Add(New SqlClient.SqlParameter("@fnkt", SqlDbType.Int, 1024, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, 1))
                    scom.ExecuteNonQuery()

                Catch ex As Exception
                    MsgBox(ex.Message)

                    ' On the first failing row the connection is closed and the command disposed
                    ' before rethrowing, so the remaining rows are not sent.
                    scom.Connection.Close()
                    scom.Dispose()
                    Throw New Exception("Restore Coldindex::" + scom.CommandText + "::Error occured." + ex.Message, ex)
                Finally

                End Try
            Next

            scom.Connection.Close()
            scom.Dispose()
            Errormessage = "169"
        End If

    End Sub


    ''' <summary>
    ''' Sends the saved history number and document id to the restore procedure; errors are shown,
    ''' wrapped and rethrown, and the connection is closed in Finally.
    ''' </summary>
    Private Sub Restore_Statushistory(ByVal save_historystatus As Integer, ByVal dokumentid As String)
        Errormessage = "179"

        Dim scomdok As New SqlClient.SqlCommand
        scomdok.CommandText = "dbo.SP_Restore_statushistory"
        scomdok.CommandType = CommandType.StoredProcedure
        scomdok.Connection = Globals.conn.scoDBConnection
        scomdok.Connection.Open()
        Try
            scomdok.Parameters.Clear()
            scomdok.Parameters.Add(New SqlClient.SqlParameter("@statushistorynr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, save_historystatus))
            scomdok.Parameters.Add(New SqlClient.SqlParameter("@dokumentid", SqlDbType.VarChar, 22, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, dokumentid))
            scomdok.ExecuteNonQuery()

        Catch ex As Exception
            MsgBox(ex.Message)

            Throw New Exception("Restore Coldindex - Delete::" + scomdok.CommandText + "::Error occured." + ex.Message, ex)
        Finally
            scomdok.Connection.Close()
            scomdok.Dispose()
        End Try

        Errormessage = "180"

    End Sub

    ''' <summary>
    ''' Starts a hidden Excel only to uninstall the add-ins and then quits it; any error is ignored.
    ''' </summary>
    Public Sub Office_Freigeben()
        Errormessage = "187"
        Try
            StartExcel()
            Disable_Enable_MenuFunctions_Excel(True)
            objExcel.Quit()
            objExcel = Nothing

        Catch ex As Exception

        End Try

        Errormessage = "188"
    End Sub

    ''' <summary>
    ''' With enable True, the three add-ins are uninstalled, each in its own Try so one missing
    ''' add-in does not stop the others. With False, the add-in chosen by the document type is
    ''' registered and installed.
    ''' </summary>
    Private Sub Handle_Excel_2010(ByVal enable As Boolean)
        If enable Then
            Try
                objExcel.AddIns("Edoka_2").Installed = False
            Catch ex As Exception

            End Try
            Try
                objExcel.AddIns("Edoka_1").Installed = False
            Catch ex As Exception

            End Try
            Try
                objExcel.AddIns("Edoka_3").Installed = False
            Catch ex As Exception

            End Try
        Else
            Try
                ' Dokumenttypnr must be set before the workbook is watched, because the add-in
                ' choice depends on this row.
                Dokumenttyp.iDokumenttypnr = Dokumenttypnr
                Dokumenttyp.SelectOne()
                ' Document types with e-mail sending use the path configured as Excel_2 and add-in
                ' Edoka_2; all others use Excel_1 and Edoka_1.
                If Dokumenttyp.bEmail_versand.Value Then
                    Dim sDef_Excel As String
                    sDef_Excel = Globals.DivFnkt.XML_Param("Excel_2")

                    ' An empty configured path means no add-in is loaded.
                    If sDef_Excel <> "" Then
                        ' The second argument False registers the add-in file in place without
                        ' copying it.
                        objExcel.AddIns.Add(sDef_Excel, False)
                        objExcel.AddIns("Edoka_2").Installed = False
                        ' Switching Installed off and then on makes Excel reload the add-in even
                        ' if it was already installed.
                        objExcel.AddIns("Edoka_2").Installed = True
                    End If
                Else
                    Dim sDef_Excel As String
                    sDef_Excel = Globals.DivFnkt.XML_Param("Excel_1")

                    If sDef_Excel <> "" Then
                        objExcel.AddIns.Add(sDef_Excel, False)
                        objExcel.AddIns("Edoka_1").Installed = False
                        objExcel.AddIns("Edoka_1").Installed = True
                    End If
                End If
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Resume Next keeps any Excel error from reaching the caller; the add-in handling is done by
    ''' Handle_Excel_2010, where True unloads and False loads the add-in.
    ''' </summary>
    Public Sub Disable_Enable_MenuFunctions_Excel(ByVal Enable As Boolean)
        Dim bm As Object
        Dim i As Integer
        Errormessage = "193"

        On Error Resume Next

        Handle_Excel_2010(Enable)
        Exit Sub

        For i = 1 To objExcel.CommandBars.Count()
            objExcel.CommandBars(i).Reset()
        Next

        For Each bm In objExcel.CommandBars.FindControls(, 18)
            bm.enabled = Enable
        Next
        For Each bm In objExcel.CommandBars.FindControls(, 23)
            bm.enabled = Enable
        Next
        For Each bm In objExcel.CommandBars.FindControls(, 748)
            bm.enabled = Enable
        Next

        For Each bm In objExcel.CommandBars.FindControls(, 3823)
            bm.enabled = Enable
        Next



        If Dokumenttyp.bEmail_versand.Value Then
            For Each bm In objExcel.CommandBars.FindControls(, 30095)
                bm.enabled = True
            Next
        Else
            For Each bm In objExcel.CommandBars.FindControls(, 30095)
                bm.enabled = Enable
            Next
        End If

        For Each bm In objExcel.CommandBars.FindControls(, 797)
            bm.enabled = Enable
        Next
        For Each bm In objExcel.CommandBars.FindControls(, 777)
            bm.enabled = Enable
        Next
        For Each bm In objExcel.CommandBars.FindControls(, 30017)
            bm.enabled = Enable
        Next

        For Each bm In objExcel.CommandBars.FindControls(, 30045)
            bm.enabled = Enable
        Next
        Errormessage = "194"


    End Sub

    ''' <summary>
    ''' Starts a new Excel, unloads the add-ins and leaves that instance visible; returns no value.
    ''' </summary>
    Public Function ResetFunctions_Excel()
        Errormessage = "195"
        StartExcel()
        Disable_Enable_MenuFunctions_Excel(True)
        objExcel.Visible = True
        Errormessage = "196"

    End Function

    ''' <summary>
    ''' When True, Finishing skips the still-active check and always uploads the file.
    ''' </summary>
    Public bldokument As Boolean = False
    Public bldelquittungkube As Boolean = False
    Public BLQuittungstext As String = ""
    Public BLUnterschrift1 As String = ""
    Public BLUnterschrift2 As String = ""
    Public BLDel2Page As Boolean = False
    Public BLAdresse1 As String = ""
    Public BLAdresse2 As String = ""
    Public SaveBLDossier As Boolean = False

    Private savecount As Integer = 0
    ''' <summary>
    ''' Set by Save_Data and Restore_Data and read by Finishing to choose the result message.
    ''' </summary>
    Private docsaved As Boolean = False
End Class
