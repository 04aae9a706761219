' Checks that the work document holds exactly one bibliography source with the expected book
' details and that the target sentence is followed by a citation field. The source XML is parsed
' from the first custom XML part into typed elements by GetElementsByTagName. Each property is
' then tested in turn, returning False at the first mismatch.
Imports System.Reflection
Imports System.Xml
Imports DocumentFormat.OpenXml.Bibliography
Imports DocumentFormat.OpenXml.Packaging
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 「名残だそうです。」の文末に参考文献[1]を挿入する。
''' </summary>
Public Class Verifier1_4_4
    Inherits AbstractWordprocessingDocumentVerifier
    Private Const TargetText As String = "名残だそうです。"
    Private Const TextPattern As String = " CITATION 山田太\d+ \\l 1041  \[山田太郎 2014\]"

    Protected Overrides Function VerifyInner() As Boolean

        ' Sources are read only from the first custom XML part, so a work without one fails.
        If WorkDocument.Document.MainDocumentPart.CustomXmlParts().FirstOrDefault Is Nothing Then
            Return False
        End If
        Dim workSourceList As IList(Of Source) = GetElementsByTagName(Of DocumentFormat.OpenXml.Bibliography.Source)(WorkDocument.Document.MainDocumentPart.CustomXmlParts().FirstOrDefault, "b:Source")

        ' Zero sources and several sources both fail, so extra entries in the source list are
        ' rejected.
        If workSourceList.Count <> 1 Then
            Return False
        End If

        Dim workSource = workSourceList.FirstOrDefault

        If workSource Is Nothing Then
            Return False
        End If

        If Not "Book".Equals(workSource.SourceType.Text) Then 'ソースの種類 = "Book"
            Return False
        End If

        If workSource.AuthorList Is Nothing Then
            Return False
        End If
        Dim workSourceAuthor As DocumentFormat.OpenXml.Bibliography.Author = workSource.AuthorList.Author

        If workSourceAuthor Is Nothing Then
            Return False
        End If

        ' InnerText joins the text of every element under the author, such as a last and a first
        ' name, with no separator between them.
        If Not "山田太郎".Equals(workSourceAuthor.InnerText) Then
            Return False
        End If

        If workSource.Title Is Nothing OrElse Not "猫の不思議".Equals(workSource.Title.Text) Then 'タイトル = "猫の不思議"
            Return False
        End If
        If workSource.Year Is Nothing OrElse Not "2016".Equals(workSource.Year.Text) Then '年 = "2016"
            Return False
        End If
        ' The city must be absent altogether; even an empty City element fails.
        If workSource.City IsNot Nothing Then '都市 = ""
            Return False
        End If
        If workSource.Publisher Is Nothing OrElse Not "ねずみ出版".Equals(workSource.Publisher.Text) Then '出版元 = "ねずみ出版"
            Return False
        End If

        ' The citation's field must follow the target sentence in its paragraph.
        Dim workParagraph = WorkDocument.GetParagraph(TargetText, True, False, True)
        If workParagraph Is Nothing OrElse Not workParagraph.InnerText.Contains(TargetText & " CITATION ") Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Parses the part's XML and builds one T for each element whose qualified name equals tagName,
    ''' passing that element's outer XML to T's constructor. T must have a public constructor taking
    ''' a single String, and the prefix in tagName must match the one used in the part.
    ''' </summary>
    Private Function GetElementsByTagName(Of T)(ByVal openXmlPart As OpenXmlPart, ByVal tagName As String) As List(Of T)

        If openXmlPart Is Nothing Then
            Throw New ArgumentNullException
        End If
        If String.IsNullOrEmpty(tagName) Then
            Throw New ArgumentNullException
        End If
        Dim xmlDocument As New XmlDocument
        ' Clearing the resolver stops the loader from fetching external DTDs or entities
        ' referenced by the part.
        xmlDocument.XmlResolver = Nothing
        xmlDocument.Load(openXmlPart.GetStream)
        Dim result As New List(Of T)
        Dim nodeList As XmlNodeList = xmlDocument.GetElementsByTagName(tagName)
        Dim ci As ConstructorInfo = GetType(T).GetConstructor(New List(Of Type)(New Type() {GetType(String)}).ToArray())
        For i As Integer = 0 To nodeList.Count - 1
            Dim node As XmlNode = nodeList.Item(i)
            result.Add(ci.Invoke(New List(Of Object)(New Object() {node.OuterXml}).ToArray()))
        Next
        Return result
    End Function
End Class
