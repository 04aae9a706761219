' Checks that the work document contains a bibliography source with the required type, author,
' title and year. It searches every custom XML part of the main document, and GetElementsByTagName
' parses each part with XmlDocument. Each b:Source element is rebuilt as an OpenXml Source from
' its outer XML. Only the first source found is checked.
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Bibliography
Imports Zalrovan.Mos.Mos2016.Core
Public Class Verifier3_4_3
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        '指定内容で文献ソースを追加する
        Dim bookSource As Source = WorkDocument.Document.MainDocumentPart.CustomXmlParts.SelectMany(Function(p) GetElementsByTagName(Of Source)(p, "b:Source")).FirstOrDefault()
        If bookSource Is Nothing Then
            Return False
        End If

        '[データ型]が「Book」であることの確認
        If Not "Book".Equals(bookSource.SourceType.Text) Then
            Return False
        End If

        '[著者]が「日本太郎」であることの確認
        Dim author As Author = bookSource.AuthorList?.Author
        ' A source without an author list, or with one that has no Author element, fails.
        If author Is Nothing Then
            Return False
        End If
        ' InnerText joins every name element under the author. A person stored as separate last
        ' and first names is therefore compared as those parts concatenated in document order,
        ' with no separator.
        If Not "日本太郎".Equals(author.InnerText) Then
            Return False
        End If

        '[タイトル]が「歴史入門」であることの確認
        If Not "歴史入門".Equals(bookSource.Title.Text) Then
            Return False
        End If

        '[年]が「2016」であることの確認
        If Not "2016".Equals(bookSource.Year.Text) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Throws ArgumentNullException for a null part or an empty tag name. T must have a public
    ''' constructor that takes one String.
    ''' </summary>
    Private Function GetElementsByTagName(Of T)(openXmlPart As OpenXmlPart, tagName As String) As List(Of T)

        If openXmlPart Is Nothing Then
            Throw New ArgumentNullException()
        End If

        If String.IsNullOrEmpty(tagName) Then
            Throw New ArgumentNullException()
        End If

        Dim doc As New Xml.XmlDocument()
        ' With no resolver, loading fetches no external DTDs or entities.
        doc.XmlResolver = Nothing
        doc.Load(openXmlPart.GetStream())

        Dim elementsByTagName As New List(Of T)()
        ' XmlDocument matches the qualified name as written, so a source stored under a prefix
        ' other than "b" is not found.
        Dim nodeList As Xml.XmlNodeList = doc.GetElementsByTagName(tagName)
        ' The single-String constructor of OpenXml elements parses outer XML, and each matched
        ' node's OuterXml is passed to it.
        Dim constructorInfo As System.Reflection.ConstructorInfo = GetType(T).GetConstructor( _
                         New List(Of Type)(New Type() {GetType(String)}).ToArray())
        For i As Integer = 0 To nodeList.Count - 1
            Dim xmlNode As Xml.XmlNode = nodeList(i)
            elementsByTagName.Add(constructorInfo.Invoke( _
                         New List(Of Object)(New Object() {xmlNode.OuterXml}).ToArray()))
        Next

        Return elementsByTagName
    End Function

End Class
