' Stand-in for Excel (no Excel on these machines): only the members the plug-in calls. Each open
' workbook is a window captioned "Microsoft Excel - <file name>", shown while the application is
' visible; Ctrl+W on it closes the workbook. The add-in list is kept across Application objects.
Imports System.IO
Imports System.Runtime.InteropServices

<ProgId("Excel.Application")>
Public Class Application
    Private m_Visible As Boolean
    Public ReadOnly Workbooks As New Workbooks(Me)
    Public ReadOnly AddIns As New AddIns
    Public ReadOnly CommandBars As Object

    Public Property Visible As Boolean
        Get
            Return m_Visible
        End Get
        Set(ByVal value As Boolean)
            m_Visible = value
            For Each wb In Workbooks.Open_Books
                wb.Window.Form.Visible = value
            Next
        End Set
    End Property

    Public ReadOnly Property ActiveWorkbook As Workbook
        Get
            Return Workbooks.Open_Books.LastOrDefault
        End Get
    End Property

    Public ReadOnly Property ActiveWindow As Window
        Get
            Return ActiveWorkbook.Window
        End Get
    End Property

    Public ReadOnly Property Application As Application
        Get
            Return Me
        End Get
    End Property

    Public Sub Quit()
        ' Only closes the workbook windows; Excel's Quit also ends the application.
        Workbooks.Close()
    End Sub
End Class

Public Class Workbooks
    Private ReadOnly App As Application
    Friend ReadOnly Open_Books As New List(Of Workbook)

    Friend Sub New(ByVal app As Application)
        Me.App = app
    End Sub

    ''' <summary>
    ''' The file is never read or checked, so a missing or invalid file still opens a window, where
    ''' Excel would raise an error.
    ''' </summary>
    Public Function Open(ByVal Filename As String) As Workbook
        Dim wb As New Workbook
        wb.Window.Form.Text = "Microsoft Excel - " & Path.GetFileName(Filename)
        AddHandler wb.Window.Form.FormClosed, Sub() Open_Books.Remove(wb)
        Open_Books.Add(wb)
        wb.Window.Form.Visible = App.Visible
        Return wb
    End Function

    Public Sub Close()
        For Each wb In Open_Books.ToList
            wb.Window.Form.Close()
        Next
    End Sub
End Class

Public Class Workbook
    Public ReadOnly Window As New Window
End Class

Public Class Window
    Friend ReadOnly Form As New Form With {.KeyPreview = True}

    Public Sub New()
        AddHandler Form.KeyDown, Sub(s, e) If e.Control AndAlso e.KeyCode = Keys.W Then Form.Close()
    End Sub

    Public WriteOnly Property WindowState As XlWindowState
        Set(ByVal value As XlWindowState)
            ' The value passed is ignored and the form always maximizes, whereas Excel applies the
            ' state given.
            Form.WindowState = FormWindowState.Maximized
        End Set
    End Property
End Class

Public Enum XlWindowState
    xlMaximized = -4137
End Enum

Public Class AddIns
    Private Shared ReadOnly Known As New Dictionary(Of String, AddIn)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>An unknown name throws, as in Excel.</summary>
    Default Public ReadOnly Property Item(ByVal Name As String) As AddIn
        Get
            Return Known(Name)
        End Get
    End Property

    Public Function Add(ByVal Filename As String, Optional ByVal CopyFile As Boolean = False) As AddIn
        Dim name = Path.GetFileNameWithoutExtension(Filename)
        If Not Known.ContainsKey(name) Then Known(name) = New AddIn With {.Name = name}
        Console.WriteLine("Excel stand-in: add-in " & name & " added")
        Return Known(name)
    End Function
End Class

Public Class AddIn
    Public Name As String
    Private m_Installed As Boolean

    Public Property Installed As Boolean
        Get
            Return m_Installed
        End Get
        Set(ByVal value As Boolean)
            m_Installed = value
            Console.WriteLine("Excel stand-in: add-in " & Name & If(value, " installed", " uninstalled"))
        End Set
    End Property
End Class
