' Checks that the work document has a single SmartArt whose shapes and applied style match the
' answer document. The shape tree of the persisted drawing part is compared shape by shape on
' text. The body is then searched for diagram graphic data. Finally, the unique IDs of the two
' documents' first diagram style parts are compared.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml.Drawing.Diagrams
Imports DocumentFormat.OpenXml.Office.Drawing
Imports DocumentFormat.OpenXml.Packaging

Public Class Verifier1_5_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetObjectUri As String = "http://schemas.openxmlformats.org/drawingml/2006/diagram"
    Private Const TargetUniqueId As String = "urn:microsoft.com/office/officeart/2005/8/quickstyle/3d4"

    Protected Overrides Function VerifyInner() As Boolean

        'スマートアートが1つのみあることを確認
        If Me.WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.Count <> 1 Then
            Return False
        End If

        Dim diagramLayoutPartWork As DiagramPersistLayoutPart = Me.WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault()
        Dim diagramLayoutPartAnswer As DiagramPersistLayoutPart = Me.AnswerDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault()

        If diagramLayoutPartWork Is Nothing Then
            Return False
        End If

        'スライドのオブジェクト内容に、変更点がないか確認する
        Dim shapeTreeWork As ShapeTree = diagramLayoutPartWork.RootElement.Elements(Of ShapeTree).FirstOrDefault()
        If shapeTreeWork Is Nothing Then
            Return False
        End If
        Dim shapeTreeAnswer As ShapeTree = diagramLayoutPartAnswer.RootElement.Elements(Of ShapeTree).FirstOrDefault()
        ' Only direct child shapes of the tree are taken, so shapes nested inside group shapes are
        ' not compared.
        Dim shapeWorkList As IEnumerable(Of Office.Drawing.Shape) = shapeTreeWork.Elements(Of Office.Drawing.Shape)()
        Dim shapeAnswerList As IEnumerable(Of Office.Drawing.Shape) = shapeTreeAnswer.Elements(Of Office.Drawing.Shape)()
        Dim cntWork As Integer = shapeWorkList.Count
        Dim cntAnswer As Integer = shapeAnswerList.Count
        'スライドオブジェクトの個数が同一であることを確認
        If cntWork <> cntAnswer Then
            Return False
        End If
        '各オブジェクト内容が一致しているか確認
        For ixObj As Integer = 0 To cntAnswer - 1
            Dim textWork = shapeWorkList(ixObj).InnerText
            Dim textAnswer = shapeAnswerList(ixObj).InnerText
            If Not textWork.Equals(textAnswer) Then
                Return False
            End If
        Next

        'Uriが"http://schemas.openxmlformats.org/drawingml/2006/diagram"のスマートアートが使用されている。
        Dim graphicDataWork As GraphicData = Me.WorkDocument.Body.Descendants(Of GraphicData).FirstOrDefault(Function(g) TargetObjectUri.Equals(g.Uri.Value))
        If graphicDataWork Is Nothing Then
            Return False
        End If

        'Uniqueid="urn:microsoft.com/office/officeart/2005/8/quickstyle/3d4"のスタイル部分を確認
        Dim diagramStylePartWork = Me.WorkDocument.Document.MainDocumentPart.DiagramStyleParts.FirstOrDefault()
        Dim styleDefinitionWork As StyleDefinition = diagramStylePartWork.StyleDefinition
        Dim graphicDataAnswer As GraphicData = Me.AnswerDocument.Body.Descendants(Of GraphicData).FirstOrDefault(Function(g) TargetObjectUri.Equals(g.Uri.Value))

        Dim diagramStylePartAnswer = Me.AnswerDocument.Document.MainDocumentPart.DiagramStyleParts.FirstOrDefault()
        Dim styleDefinitionAnswer As StyleDefinition = diagramStylePartAnswer.StyleDefinition
        ' The style definition's unique ID identifies the SmartArt style chosen, so a different
        ' style gives a mismatch even when the shapes and texts agree. Only the first style part
        ' of each document is read.
        If Not Me.IsSameVal_OpenXmlSimpleType(styleDefinitionWork.UniqueId, styleDefinitionAnswer.UniqueId, Nothing) Then
            Return False
        End If

        Return True

    End Function

End Class
