Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' Moves a document's stored content between the database and a file.
''' </summary>
Public Class DocMgmt

    ''' <summary>
    ''' Any failure, including no row for the id, gives False rather than an exception.
    ''' </summary>
    Public Function Get_From_DB(ByVal dokumentid As String, ByVal filename As String, ByVal x As String) As Boolean
        Try
            ' With provider-specific types the column holds a SqlBinary, whose Value, bound late,
            ' is the byte array written to the file.
            File.WriteAllBytes(filename, Globals.conn.Exec("dbo.SP_Dokumentinhalt_Get", New SqlParameter("@dokumentid", dokumentid)).Rows(0)("inhalt").Value)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub Save_To_DB(ByVal dokumentid As String, ByVal filename As String)
        ' Errors from reading the file or from the database are not caught here.
        Globals.conn.Exec("dbo.SP_Dokumentinhalt_Save", New SqlParameter("@dokumentid", dokumentid), New SqlParameter("@inhalt", File.ReadAllBytes(filename)))
    End Sub
End Class
