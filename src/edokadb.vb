Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Namespace edokadb

    ''' <summary>
    ''' The connection that the data classes share. Exec runs a stored procedure on it; a closed
    ''' connection is opened for the call and closed again.
    ''' </summary>
    Public Class clsConnectionProvider
        ''' <summary>
        ''' The connection string is read from FiVo_Param.xml when the provider is created; the
        ''' connection itself stays closed until a call opens it.
        ''' </summary>
        Public scoDBConnection As New SqlConnection(Globals.DivFnkt.XML_Param("ConnectionString"))

        Public Sub OpenConnection()
            scoDBConnection.Open()
        End Sub

        Public Sub CloseConnection(ByVal bCommitPendingTransaction As Boolean)
            scoDBConnection.Close()
        End Sub

        Public Function Exec(ByVal sProcedure As String, ByVal ParamArray params() As SqlParameter) As DataTable
            Dim scom As New SqlCommand(sProcedure, scoDBConnection)
            scom.CommandType = CommandType.StoredProcedure
            ' A SqlParameter can belong to only one command's collection, so each call needs newly
            ' created parameters, as the callers shown build them inline.
            scom.Parameters.AddRange(params)
            Dim dt As New DataTable
            Dim da As New SqlDataAdapter(scom)
            ' Columns then hold SqlTypes values such as SqlInt32 or SqlBinary, and a database NULL
            ' becomes that type's Null instead of DBNull, which lets clsDokument assign row values
            ' straight to its Sql-typed fields.
            da.ReturnProviderSpecificTypes = True
            da.Fill(dt)
            Return dt
        End Function
    End Class

    ''' <summary>
    ''' A row of dokument. Without a connection provider it works on Globals.conn.
    ''' </summary>
    Public Class clsDokument
        Public cpMainConnectionProvider As clsConnectionProvider
        Public sDokumentid As SqlString
        Public iDokumenttypnr As SqlInt32
        Public daMutiertam As SqlDateTime

        Public Sub SelectOne()
            ' Rows(0) throws when no dokument row has this id; nothing is caught here.
            Dim dr As DataRow = Exec("dbo.SP_Dokument_SelectOne", New SqlParameter("@dokumentid", sDokumentid)).Rows(0)
            iDokumenttypnr = dr("dokumenttypnr")
            daMutiertam = dr("mutiert_am")
        End Sub

        Public Sub Update()
            ' All three fields are sent as they stand; one never assigned is its SqlType's Null.
            Exec("dbo.SP_Dokument_Update", New SqlParameter("@dokumentid", sDokumentid), New SqlParameter("@dokumenttypnr", iDokumenttypnr), New SqlParameter("@mutiert_am", daMutiertam))
        End Sub

        Private Function Exec(ByVal sProcedure As String, ByVal ParamArray params() As SqlParameter) As DataTable
            ' Uses the object's own provider when one is set, else the shared Globals.conn.
            Return If(cpMainConnectionProvider, Globals.conn).Exec(sProcedure, params)
        End Function

        Public Sub Dispose()
            ' Only drops the reference and leaves the provider's connection alone; later calls
            ' fall back on Globals.conn.
            cpMainConnectionProvider = Nothing
        End Sub
    End Class

    Public Class clsDokumenttyp
        Public iDokumenttypnr As SqlInt32
        Public bEmail_versand As SqlBoolean

        Public Sub SelectOne()
            bEmail_versand = Globals.conn.Exec("dbo.SP_Dokumenttyp_SelectOne", New SqlParameter("@dokumenttypnr", iDokumenttypnr)).Rows(0)("email_versand")
        End Sub
    End Class

    Public Class clsMyDokumentDaten
    End Class

    Public Class clsOffice_vorlage
    End Class

End Namespace
