' Compares the 3-D styling of SmartArt shapes in a work document with an answer document. Each
' check method first finds the paragraphs lying between two marker paragraphs and requires the
' first one holding a drawing to be inline. It then picks a diagram persisted-layout part from
' each document and walks both shape trees in step, comparing every shape's camera preset and top
' bevel preset. VerifyInner picks the work part by position, while VerifyRealInner picks it by
' searching the diagram text. GetTargetParagraphList supplies the paragraph range to both methods.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports OfficeDrawing = DocumentFormat.OpenXml.Office.Drawing
Imports DrawingML = DocumentFormat.OpenXml.Drawing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_5_3


    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Text of the marker paragraph that opens the searched range; only paragraphs after it are
    ''' considered.
    ''' </summary>
    Private Const TargetBeforeText As String = "すべての食品群から偏りなく摂るように心がけましょう。"

    ''' <summary>
    ''' Text of the marker paragraph that closes the range; paragraphs from it onward are excluded.
    ''' </summary>
    Private Const TargetAfterText As String = "その他こころがけたいこと"

    ''' <summary>
    ''' Fragment that VerifyRealInner looks for in diagram text to choose the work document's layout
    ''' part by content instead of by index.
    ''' </summary>
    Private Const targetSmartArtInnerText As String = "内臓の働きをよくする"

    Protected Overloads Overrides Function VerifyInner() As Boolean

        ' A differing number of persisted layout parts fails the check before any paragraph or
        ' shape is examined.
        Dim workPartCount = Me.WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.Count()
        Dim answerPartCount = Me.AnswerDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.Count()

        If workPartCount <> answerPartCount Then
            Return False
        End If

        Dim wtargets = Me.GetTargetParagraphList(Me.WorkDocument, TargetBeforeText, TargetAfterText)
        If wtargets Is Nothing Then
            Return False
        End If
        ' Paragraphs in the range without a Wordprocessing Drawing are skipped, so text-only
        ' paragraphs between the markers do not matter.
        Dim workTarget = wtargets.FirstOrDefault(Function(t) t.Descendants(Of Wordprocessing.Drawing)().Count() <> 0)

        Dim atargets = Me.GetTargetParagraphList(Me.AnswerDocument, TargetBeforeText, TargetAfterText)
        Dim answerTarget = atargets.FirstOrDefault(Function(t) t.Descendants(Of Wordprocessing.Drawing)().Count() <> 0)

        If workTarget Is Nothing Then
            Return False
        End If

        Dim workDrawing = workTarget.Descendants(Of Wordprocessing.Drawing)().FirstOrDefault
        ' Inline is Nothing when the drawing is not placed in line with text, for example when it
        ' is anchored, and that fails the check.
        If workDrawing.Inline Is Nothing Then
            Return False
        End If

        ' Both documents use the part at index 1, and ElementAtOrDefault gives Nothing when there
        ' are fewer than two parts. Because the counts matched above, a non-null workPart means
        ' the answer also has a part at that index.
        Dim workPart = Me.WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.ElementAtOrDefault(1)
        Dim answerPart = Me.AnswerDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.ElementAtOrDefault(1)

        If workPart Is Nothing Then
            Return False
        End If
        Dim workShapeTree = workPart.RootElement.Elements(Of OfficeDrawing.ShapeTree)().FirstOrDefault
        If workShapeTree Is Nothing Then
            Return False
        End If
        Dim answerShapeTree = answerPart.RootElement.Elements(Of OfficeDrawing.ShapeTree)().FirstOrDefault

        ' Shapes are taken only from the direct children of the first shape tree.
        Dim workShapes = workShapeTree.Elements(Of OfficeDrawing.Shape)()
        Dim answerShapes = answerShapeTree.Elements(Of OfficeDrawing.Shape)()
        Dim workShapeCount = workShapes.Count()
        Dim answerShapeCount = answerShapes.Count()

        ' Shapes are paired by position, so the two trees must have the same count and the same
        ' order.
        If workShapeCount <> answerShapeCount Then
            Return False
        End If

        For i = 0 To answerShapeCount - 1
            Dim workShape = workShapes(i)
            Dim answerShape = answerShapes(i)

            Dim wScene3d = workShape.ShapeProperties.Elements(Of DrawingML.Scene3DType)().FirstOrDefault
            Dim aScene3d = answerShape.ShapeProperties.Elements(Of DrawingML.Scene3DType)().FirstOrDefault
            ' Xor fails only when exactly one side has a Scene3D element. When both lack it, the
            ' null-conditional access below passes Nothing for both presets.
            If wScene3d Is Nothing Xor aScene3d Is Nothing Then
                Return False
            End If
            If Not Me.IsSameVal_OpenXmlSimpleType(wScene3d?.Camera.Preset, aScene3d?.Camera.Preset, Nothing) Then
                Return False
            End If

            Dim wShape3d = workShape.ShapeProperties.Elements(Of DrawingML.Shape3DType)().FirstOrDefault
            Dim aShape3d = answerShape.ShapeProperties.Elements(Of DrawingML.Shape3DType)().FirstOrDefault
            If wShape3d Is Nothing Xor aShape3d Is Nothing Then
                Return False
            End If
            ' Null-conditional access on BevelTop lets shapes without a top bevel be compared as
            ' Nothing instead of throwing.
            If Not Me.IsSameVal_OpenXmlSimpleType(wShape3d?.BevelTop?.Preset, aShape3d?.BevelTop?.Preset, Nothing) Then
                Return False
            End If

        Next

        Return True
    End Function

    ''' <summary>
    ''' Follows the same steps as VerifyInner but skips the part-count check. It picks the work part
    ''' by its text content, while the answer part stays at index 1.
    ''' </summary>
    Protected Overloads Overrides Function VerifyRealInner() As Boolean
        Dim wtargets = Me.GetTargetParagraphList(Me.WorkDocument, TargetBeforeText, TargetAfterText)
        If wtargets Is Nothing Then
            Return False
        End If
        Dim workTarget = wtargets.FirstOrDefault(Function(t) t.Descendants(Of Wordprocessing.Drawing)().Count() <> 0)

        Dim atargets = Me.GetTargetParagraphList(Me.AnswerDocument, TargetBeforeText, TargetAfterText)
        Dim answerTarget = atargets.FirstOrDefault(Function(t) t.Descendants(Of Wordprocessing.Drawing)().Count() <> 0)

        If workTarget Is Nothing Then
            Return False
        End If

        Dim workDrawing = workTarget.Descendants(Of Wordprocessing.Drawing)().FirstOrDefault
        If workDrawing.Inline Is Nothing Then
            Return False
        End If
        Dim answerPart = Me.AnswerDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.ElementAtOrDefault(1)
        ' Picks the first work layout part whose drawing contains a text run holding the fragment,
        ' so the diagram is found wherever it sits in the part collection.
        Dim workPart = Me.WorkDocument.Document.MainDocumentPart.DiagramPersistLayoutParts.FirstOrDefault(
            Function(t)
                Return t.Drawing.Descendants(Of DrawingML.Text)().Where(Function(te) te.Text.Contains(targetSmartArtInnerText)).Count() <> 0
            End Function)
        If workPart Is Nothing Then
            Return False
        End If
        Dim workShapeTree = workPart.RootElement.Elements(Of OfficeDrawing.ShapeTree)().FirstOrDefault
        If workShapeTree Is Nothing Then
            Return False
        End If
        Dim answerShapeTree = answerPart.RootElement.Elements(Of OfficeDrawing.ShapeTree)().FirstOrDefault
        Dim workShapes = workShapeTree.Elements(Of OfficeDrawing.Shape)()
        Dim answerShapes = answerShapeTree.Elements(Of OfficeDrawing.Shape)()
        Dim workShapeCount = workShapes.Count()
        Dim answerShapeCount = answerShapes.Count()
        If workShapeCount <> answerShapeCount Then
            Return False
        End If

        For i = 0 To answerShapeCount - 1
            Dim workShape = workShapes(i)
            Dim answerShape = answerShapes(i)

            Dim wScene3d = workShape.ShapeProperties.Elements(Of DrawingML.Scene3DType)().FirstOrDefault
            Dim aScene3d = answerShape.ShapeProperties.Elements(Of DrawingML.Scene3DType)().FirstOrDefault
            If wScene3d Is Nothing Xor aScene3d Is Nothing Then
                Return False
            End If
            If Not Me.IsSameVal_OpenXmlSimpleType(wScene3d?.Camera.Preset, aScene3d?.Camera.Preset, Nothing) Then
                Return False
            End If

            Dim wShape3d = workShape.ShapeProperties.Elements(Of DrawingML.Shape3DType)().FirstOrDefault
            Dim aShape3d = answerShape.ShapeProperties.Elements(Of DrawingML.Shape3DType)().FirstOrDefault
            If wShape3d Is Nothing Xor aShape3d Is Nothing Then
                Return False
            End If
            If Not Me.IsSameVal_OpenXmlSimpleType(wShape3d?.BevelTop?.Preset, aShape3d?.BevelTop?.Preset, Nothing) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns the paragraphs strictly between the two marker paragraphs, by their position in
    ''' GetParagraphs(), or Nothing when either marker is missing. For example, a before index of 4
    ''' and an after index of 8 yield the paragraphs at 5, 6 and 7. If the after marker comes first,
    ''' the result is empty.
    ''' </summary>
    Private Function GetTargetParagraphList(ByVal document As Zalrovan.Mos.Mos2016.Core.WordprocessingDocument, ByVal beforeText As String, ByVal afterText As String) As IEnumerable(Of Paragraph)

        Dim beforeParagraph = document.GetParagraph(beforeText, True, False, True)

        If beforeParagraph Is Nothing Then
            Return Nothing
        End If

        Dim beforeIndex = document.GetParagraphs().IndexOf(beforeParagraph)


        Dim afterParagraph = document.GetParagraph(afterText, True, False, True)
        If afterParagraph Is Nothing Then
            Return Nothing
        End If

        Dim afterIndex = document.GetParagraphs().IndexOf(afterParagraph)

        ' The Where query is deferred, so it runs again on each enumeration and calls IndexOf for
        ' every paragraph it tests.
        Return document.GetParagraphs().Where(Function(t) document.GetParagraphs().IndexOf(t) > beforeIndex AndAlso afterIndex > document.GetParagraphs().IndexOf(t))

    End Function
End Class
