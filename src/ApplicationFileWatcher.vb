''' <summary>
''' Watches the window of a document open in an Office application and raises DocumentClosed once
''' that window is gone.
''' </summary>
Public Class ApplicationFileWatcher
    Private WithEvents tmrWatch As New Timer With {.Interval = 500}

    Public Filename As String
    ''' <summary>2 = Excel.</summary>
    Public ApplicationType As Integer

    Public Event DocumentClosed()

    ''' <summary>
    ''' The caption Excel shows for the maximized workbook.
    ''' </summary>
    Public ReadOnly Property WindowName As String
        Get
            Return If(ApplicationType = 2, "Microsoft Excel - ", "") & Filename
        End Get
    End Property

    Public Sub Start()
        tmrWatch.Start()
    End Sub

    Public Sub Stopp()
        tmrWatch.Stop()
    End Sub

    Public Function doc_is_active() As Boolean
        Return Win32API.FindWindow(Nothing, WindowName) <> 0
    End Function

    Private Sub tmrWatch_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrWatch.Tick
        If Not doc_is_active() Then RaiseEvent DocumentClosed()
    End Sub
End Class
