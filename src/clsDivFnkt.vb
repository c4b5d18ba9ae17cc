Imports System.IO

Public Class clsDivFnkt

    Public Function ExtractFilename(ByVal sPfad As String) As String
        Return Path.GetFileName(sPfad)
    End Function

    ''' <summary>
    ''' A value of the settings file FiVo_Param.xml beside this library; "" when it is absent.
    ''' </summary>
    Public Function XML_Param(ByVal sName As String) As String
        Dim doc As New Xml.XmlDocument
        doc.Load(Path.Combine(Path.GetDirectoryName(GetType(clsDivFnkt).Assembly.Location), "FiVo_Param.xml"))
        Dim node As Xml.XmlElement = doc.DocumentElement(sName)
        Return If(node Is Nothing, "", node.InnerText)
    End Function
End Class
