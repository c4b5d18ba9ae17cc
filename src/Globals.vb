''' <summary>
''' What the plug-in's classes share: the database connection, the helper functions, the open
''' documents keyed by bare file name, and the handle of the host's main window.
''' </summary>
Public Module Globals
    Public DivFnkt As New clsDivFnkt
    Public conn As New edokadb.clsConnectionProvider
    Public Words As New Collection
    Public Apphandle As Integer
End Module
