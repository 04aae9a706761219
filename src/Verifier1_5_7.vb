' Checks that document properties with content were removed. VerifyInner requires no custom XML
' parts, no Run in any header or footer, and a nonempty last-modified-by value. VerifyRealInner
' allows either no custom XML parts or exactly one whose Sources element holds a single source
' tagged "俳句2014"; it applies the same header and footer checks and does not look at the author.
' GetElementsByTagName loads a part's XML and builds typed OpenXml elements from each matching
' node.
Imports System.Xml
Imports DocumentFormat.OpenXml.Bibliography
Imports DocumentFormat.OpenXml.Packaging
Imports Run = DocumentFormat.OpenXml.Wordprocessing.Run
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' [1.5.7]文書のプロパティをアイテムが含まれない状態にする
''' </summary>
''' <remarks></remarks>
Public Class Verifier1_5_7
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        '要素がない→カスタムプロパティの場合（存在しない）
        If workDocument.Document.MainDocumentPart.CustomXmlParts.Count() <> 0 Then
            Return False
        End If

        'ヘッダーにテキストが含まれるとNG
        Dim headers = workDocument.Document.MainDocumentPart.HeaderParts.ToList()
        ' A header counts as holding text if it has at least one Run anywhere inside it, even an
        ' empty one.
        If 0 < headers.Where(Function(h As HeaderPart) 0 < h.Header.Descendants(Of Run)().Count()).Count() Then
            Return False
        End If

        'フッターにテキストが含まれるとNG
        Dim footers = workDocument.Document.MainDocumentPart.FooterParts.ToList()
        If 0 < footers.Where(Function(h As FooterPart) 0 < h.Footer.Descendants(Of Run)().Count()).Count() Then
            Return False
        End If

        '要素がない→作成者（作成者を設定できないため、最終更新者で代用）
        If String.IsNullOrEmpty(workDocument.LastModifiedBy) Then
            Return False
        End If

        Return True

    End Function

    Protected Overrides Function VerifyRealInner() As Boolean

        '要素が１つ　→ ドキュメントにある参考文献を選択
        If workDocument.Document.MainDocumentPart.CustomXmlParts.Count() <> 0 Then

            ' More than one custom XML part fails.
            If workDocument.Document.MainDocumentPart.CustomXmlParts.Count() <> 1 Then
                Return False
            End If

            ' Only the first Sources element of the single custom XML part is checked.
            Dim bibliographySources = GetElementsByTagName(Of Sources)(workDocument.Document.MainDocumentPart.CustomXmlParts().FirstOrDefault(), "b:Sources").FirstOrDefault()
            If bibliographySources Is Nothing Then
                Return False
            End If

            ' Exactly one child means exactly one bibliography source is left.
            If bibliographySources.ChildElements.Count <> 1 Then
                Return False
            End If

            ' Exactly one Tag must have this inner text; zero or two such tags both fail.
            If bibliographySources.Descendants(Of Tag).Where(Function(tag As Tag)
                                                                 Return String.Equals("俳句2014", tag.InnerText)
                                                             End Function).Count() <> 1 Then
                Return False
            End If
        End If

        'ヘッダーにテキストが含まれるとNG
        Dim headers = workDocument.Document.MainDocumentPart.HeaderParts.ToList()
        If 0 < headers.Where(Function(h As HeaderPart) h.Header IsNot Nothing AndAlso 0 < h.Header.Descendants(Of Run)().Count()).Count() Then
            Return False
        End If

        'フッターにテキストが含まれるとNG
        Dim footers = workDocument.Document.MainDocumentPart.FooterParts.ToList()
        If 0 < footers.Where(Function(h As FooterPart) 0 < h.Footer.Descendants(Of Run)().Count()).Count() Then
            Return False
        End If

        ' 作成者を設定できない為、検証しない

        Return True
    End Function

    ''' <summary>
    ''' Throws ArgumentNullException for a null part or an empty tag name.
    ''' </summary>
    Private Function GetElementsByTagName(Of T)(openXmlPart As OpenXmlPart, tagName As String) As List(Of T)
        If openXmlPart Is Nothing Then
            Throw New ArgumentNullException
        End If

        If String.IsNullOrEmpty(tagName) Then
            Throw New ArgumentNullException
        End If

        Dim xmlDoc = New XmlDocument()
        xmlDoc.XmlResolver = Nothing
        xmlDoc.Load(openXmlPart.GetStream())

        Dim result = New List(Of T)()

        ' XmlDocument matches the qualified name, so the tag name must include the prefix used in
        ' the file, as in "b:Sources".
        Dim nodes = xmlDoc.GetElementsByTagName(tagName)
        ' Looks up a constructor of T that takes one String; OpenXml element types accept their
        ' outer XML this way.
        Dim constructor = GetType(T).GetConstructor((New List(Of Type)({GetType(System.String)})).ToArray())

        For i = 0 To nodes.Count - 1
            Dim node = nodes(i)
            ' Each element is parsed from the node's outer XML, giving one result per match in
            ' document order.
            result.Add(CType(constructor.Invoke((New List(Of Object)({node.OuterXml})).ToArray()), T))
        Next
        Return result

    End Function
End Class
