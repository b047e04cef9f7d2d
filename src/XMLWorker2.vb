' Reads lookup data from XML files. XMLReader loads the embedded tags.xml and maps each Message's
' MainTag to the set of its SubTag texts. getIDs copies the TPID and TID values from settings.xml
' in the application base directory. External resolution is switched off on both documents.
Imports System.Xml
Imports System.IO
Imports System.Runtime.InteropServices
Imports Talnedor.Position.ResourceExtractor

<Guid("DF939023-0664-4e7f-A2F5-A6A32FC79FEF")> _
<ClassInterface(ClassInterfaceType.None)> _
<ComVisible(False)> _
Friend Class XMLWorker2
    Friend Shared xmlFileStream As FileStream

    Function XMLReader(ByRef tagHT As Hashtable) As Boolean


        Dim xmlDoc As New XmlDocument
        xmlDoc.XmlResolver = Nothing
        Dim nodeList As XmlNodeList
        Dim msgNode As XmlNode
        Dim msgElement As XmlElement
        Dim valHT As Hashtable

        Dim sReader As StreamReader = Nothing
        ' Returns False without touching tagHT if the resource is missing or is not well-formed
        ' XML. The reader is closed in either case.
        Try
            sReader = New StreamReader(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("Talnedor.Position.tags.xml"))
            xmlDoc.LoadXml(sReader.ReadToEnd())
        Catch e As Exception
            Return False
        Finally
            If Not sReader Is Nothing Then
                sReader.Close()
                sReader.Dispose()
            End If
        End Try
        Try
            nodeList = xmlDoc.DocumentElement.GetElementsByTagName("Message")
            For Each msgNode In nodeList
                valHT = New Hashtable()
                msgElement = CType(msgNode, XmlElement)
                Dim xmlNList As XmlNodeList = msgElement.GetElementsByTagName("SubTag")
                ' Each SubTag text is stored as a key with the dummy value 1, so valHT acts as a
                ' set. Empty texts are skipped, and a repeated text throws.
                If xmlNList.Count > 0 Then
                    For Each xNode As XmlNode In xmlNList
                        If xNode.InnerText.Length > 0 Then
                            valHT.Add(xNode.InnerText, 1)
                        End If
                    Next
                End If
                xmlNList = msgElement.GetElementsByTagName("MainTag")

                ' Only the first MainTag is used as the key. A missing MainTag, or one already in
                ' tagHT, throws and makes the method return False, while entries added earlier
                ' stay in tagHT.
                tagHT.Add(xmlNList(0).InnerText, valHT)
                valHT = Nothing
            Next
        Catch e As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' infoStr must have at least two elements: TPID goes to index 0 and TID to index 1. If
    ''' settings.xml cannot be loaded, the array is left unchanged. A missing element throws to the
    ''' caller.
    ''' </summary>
    Sub getIDs(ByRef infoStr() As String)
        Dim xmlDoc As New XmlDocument
        xmlDoc.XmlResolver = Nothing
        Dim nodeList As XmlNodeList

        Try
            xmlDoc.Load(AppDomain.CurrentDomain.BaseDirectory & "settings.xml")
        Catch ex1 As Exception
            Return
        End Try

        nodeList = xmlDoc.DocumentElement.GetElementsByTagName("TPID")
        infoStr(0) = nodeList(0).InnerText

        nodeList = xmlDoc.DocumentElement.GetElementsByTagName("TID")
        infoStr(1) = nodeList(0).InnerText

    End Sub

End Class
