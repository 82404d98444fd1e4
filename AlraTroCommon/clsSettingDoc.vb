Namespace AlraTro

    'An XML settings file, read and saved as a whole
    Public Class clsSettingDoc

        Protected xDoc As XDocument

        Protected DocFileName As String

        'Loads FileName, or starts a document holding just RootName where the file is missing
        Public Sub LoadDoc(ByVal FileName As String, ByVal RootName As String)
            DocFileName = FileName
            If IO.File.Exists(FileName) Then
                xDoc = XDocument.Load(FileName)
            Else
                xDoc = New XDocument(New XElement(RootName))
            End If
        End Sub

        'The text of NodeName inside ParentName, or DefaultValue where either is missing
        Public Function GetNodeValue(ByVal ParentName As String, ByVal NodeName As String, ByVal DefaultValue As String) As String
            Dim xNode As XElement = xDoc.Descendants(ParentName).Elements(NodeName).FirstOrDefault()
            If xNode Is Nothing Then Return DefaultValue
            Return xNode.Value
        End Function

        Public Sub SaveDoc()
            xDoc.Save(DocFileName)
        End Sub

    End Class

End Namespace
