' Grades a task about one embedded picture, found by its file name, by checking the work document
' against the answer document. VerifyInner finds the picture in both documents and compares their
' shape properties through IsSameShapeProperties and its helpers (preset geometry, solid fill,
' outline, reflection). It then requires the picture's paragraph to sit between two marker
' paragraphs found by their text, and finally compares anchor positioning with IsSamePosition.
' Each check returns False at the first mismatch, so a later check runs only after every earlier
' one has passed.
Imports DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports DocumentFormat.OpenXml.Drawing.Pictures
Imports DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml.Wordprocessing

Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_7_3
    Inherits AbstractWordprocessingDocumentVerifier

Private Const HorizontalMarginOffset As Integer = 225000
Private Const HorizontalPageOffset As Integer = 3225000
Private Const VerticalOffset As Integer = 20000

''' <summary>
''' The picture is looked up by this name in both documents, while the two text constants below are
''' searched for only in the work document to find where its second and third pages begin.
''' </summary>
Private Const PictureName As String = "img_namuru.jpg"
Private Const SecondPageStartText As String = "「医食同源」という言葉をご存知ですか？"
Private Const ThirdPageStartText As String = "五味五色の効能と代表的な食べ物"

Protected Overrides Function VerifyInner() As Boolean

' A missing picture in either document fails the task before any property is compared.
Dim workPicture As DocumentFormat.OpenXml.Drawing.Pictures.Picture = WorkDocument.GetPicture(PictureName)
If workPicture Is Nothing Then
Return False
End If

Dim answerPicture As DocumentFormat.OpenXml.Drawing.Pictures.Picture = AnswerDocument.GetPicture(PictureName)
If answerPicture Is Nothing Then
Return False
End If

' Only the first ShapeProperties under each picture is compared; if both are absent,
' IsSameShapeProperties treats them as a match.
Dim workSpPr As DocumentFormat.OpenXml.Drawing.Pictures.ShapeProperties = workPicture.Descendants(Of DocumentFormat.OpenXml.Drawing.Pictures.ShapeProperties).FirstOrDefault
Dim answerSpPr As DocumentFormat.OpenXml.Drawing.Pictures.ShapeProperties = answerPicture.Descendants(Of DocumentFormat.OpenXml.Drawing.Pictures.ShapeProperties).FirstOrDefault
If Not IsSameShapeProperties(workSpPr, answerSpPr) Then
Return False
End If

' x:同じポイントに挿入(いったんここに)
Dim workDrawing As DocumentFormat.OpenXml.Wordprocessing.Drawing = workPicture.Ancestors(Of DocumentFormat.OpenXml.Wordprocessing.Drawing).FirstOrDefault
Dim answerDrawing As DocumentFormat.OpenXml.Wordprocessing.Drawing = answerPicture.Ancestors(Of DocumentFormat.OpenXml.Wordprocessing.Drawing).FirstOrDefault
' The drawing's nearest enclosing paragraph is located, and its position among the body's children
' is taken so it can be compared with the positions of the two marker paragraphs.
Dim workBodyFirstLevelParagraph As DocumentFormat.OpenXml.Wordprocessing.Paragraph = workDrawing.Ancestors(Of DocumentFormat.OpenXml.Wordprocessing.Paragraph).FirstOrDefault
Dim workPictureParagraphIdx As Integer = WorkDocument.Body.IndexOf(workBodyFirstLevelParagraph)

Dim workSecondPageStartParagraph As DocumentFormat.OpenXml.Wordprocessing.Paragraph = WorkDocument.GetParagraph(SecondPageStartText, True, False, True)
Dim workSecondPageStartIdx As Integer = WorkDocument.Body.IndexOf(workSecondPageStartParagraph)

Dim workThirdPageStartParagraph As DocumentFormat.OpenXml.Wordprocessing.Paragraph = WorkDocument.GetParagraph(ThirdPageStartText, False, False, True)
Dim workThirdPageStartIdx As Integer = WorkDocument.Body.IndexOf(workThirdPageStartParagraph)

' The picture's paragraph must lie on the second page: at or after the paragraph that starts it
' and strictly before the one that starts the third page. With the second page starting at index
' 10 and the third at 25, indices 10 through 24 pass, while 9 and 25 fail.
If workPictureParagraphIdx < workSecondPageStartIdx Then Return False
If workThirdPageStartIdx <= workPictureParagraphIdx Then Return False

' Positioning is checked only after the picture has been placed in the right page range.
If Not IsSamePosition(workDrawing, answerDrawing) Then
Return False
End If

Return True
End Function

''' <summary>
''' 同じに配置されているか検証する。
''' </summary>
''' <param name="workDrawing">作業対象</param>
''' <param name="answerDrawing">正答</param>
''' <returns>相対位置関係が等しい場合にtrue、異なる場合にfalse</returns>
Private Function IsSamePosition(workDrawing As DocumentFormat.OpenXml.Wordprocessing.Drawing, answerDrawing As DocumentFormat.OpenXml.Wordprocessing.Drawing) As Boolean
' A: 水平方向
Dim workHorizontalPosition As DocumentFormat.OpenXml.Drawing.Wordprocessing.HorizontalPosition = workDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.HorizontalPosition).FirstOrDefault
' A drawing without a horizontal position element, such as an inline picture, fails at once.
If workHorizontalPosition Is Nothing Then Return False
Dim answerHorizontalPosition As DocumentFormat.OpenXml.Drawing.Wordprocessing.HorizontalPosition = answerDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.HorizontalPosition).FirstOrDefault
' Horizontally, the RelativeFrom basis and the alignment must both match the answer; no horizontal
' offset is compared.
If Not IsSameVal_OpenXmlSimpleType(workHorizontalPosition.RelativeFrom, answerHorizontalPosition.RelativeFrom, Nothing) Then
Return False
End If
' x:余白
If Not IsSameVal_OpenXmlLeafElement(workHorizontalPosition.HorizontalAlignment, answerHorizontalPosition.HorizontalAlignment) Then
Return False
End If

' B: 垂直方向
Dim workVerticalPosition As DocumentFormat.OpenXml.Drawing.Wordprocessing.VerticalPosition = workDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.VerticalPosition).FirstOrDefault
If workVerticalPosition Is Nothing Then Return False
Dim answerVerticalPosition As DocumentFormat.OpenXml.Drawing.Wordprocessing.VerticalPosition = answerDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.VerticalPosition).FirstOrDefault
' x:行との関係、本文を起点
If IsSameVal_OpenXmlSimpleType(workVerticalPosition.RelativeFrom, answerVerticalPosition.RelativeFrom, Nothing) Then
If Not IsSameVal_OpenXmlLeafElement(workVerticalPosition.VerticalAlignment, answerVerticalPosition.VerticalAlignment) Then
	If workVerticalPosition.VerticalAlignment IsNot Nothing Then
		Return False
	End If

	If workVerticalPosition.PositionOffset Is Nothing Then
		Return False
	End If

	' Integer.Parse throws on text that is not an integer, so a malformed offset raises an
	' exception instead of returning False. For example, 50000 and 70000 pass, while 70001 and
	' -30001 fail.
	Dim offset As Integer = Integer.Parse(workVerticalPosition.PositionOffset.Text)

	If offset < -30000 OrElse 70000 < offset Then
		Return False
	End If
End If
Else
' When RelativeFrom differs from the answer, the work is accepted only if it is positioned
' relative to the paragraph, with an offset in the same range as above.
If Not (workVerticalPosition.RelativeFrom.Value = VerticalRelativePositionValues.Paragraph) Then
	Return False
End If

If workVerticalPosition.PositionOffset Is Nothing Then
	Return False
End If

Dim paragraphOffset As Integer = Integer.Parse(workVerticalPosition.PositionOffset.Text)

If paragraphOffset < -30000 OrElse 70000 < paragraphOffset Then
	Return False
End If
End If

Return True
End Function

' a~fの部分の検証
Private Function IsSameShapeProperties(workSpPr As DocumentFormat.OpenXml.Drawing.Pictures.ShapeProperties, answerSpPr As DocumentFormat.OpenXml.Drawing.Pictures.ShapeProperties) As Boolean
' ShapeProperties, a~fの部分
If workSpPr Is Nothing Xor answerSpPr Is Nothing Then
' Xor is true when exactly one side is missing. When both are missing, the comparison ends as a
' match and none of the parts below are inspected; the helpers below follow the same pattern.
Return False
Else If workSpPr Is Nothing AndAlso answerSpPr Is Nothing Then
Return True
End If

' a:プリセット　長方形
' 5.2.3(3)との検証ロジックと同じ
Dim workPrstGeom As PresetGeometry = workSpPr.Descendants(Of PresetGeometry).FirstOrDefault
Dim answerPrstGeom As PresetGeometry = answerSpPr.Descendants(Of PresetGeometry).FirstOrDefault

' The geometry is compared first, so a wrong shape fails before fill, outline or effects are
' looked at.
If Not IsSamePresetGeometry(workPrstGeom, answerPrstGeom) Then
Return False
End If

' b:黒に塗りつぶし
Dim workSolidFill As SolidFill = workSpPr.Descendants(Of SolidFill).FirstOrDefault
Dim answerSolidFill As SolidFill = answerSpPr.Descendants(Of SolidFill).FirstOrDefault
' The first SolidFill found anywhere under each shape's properties is the one compared.
If Not IsSameSolidFill(workSolidFill, answerSolidFill) Then
Return False
End If

' c:塗りつぶしなし
Dim workLn As DocumentFormat.OpenXml.Drawing.Outline = workSpPr.Descendants(Of DocumentFormat.OpenXml.Drawing.Outline).FirstOrDefault
Dim answerLn As DocumentFormat.OpenXml.Drawing.Outline = answerSpPr.Descendants(Of DocumentFormat.OpenXml.Drawing.Outline).FirstOrDefault

' いずれかに(cが設定されていれば)Nullでない場合、d～の検証はおこなう
If workLn Is Nothing Xor answerLn Is Nothing Then
Return False
End If

' The NoFill inside the outlines is compared only when both outlines exist, and only for presence:
' both having it or both lacking it passes. Outline width, color and dash settings are not
' compared.
If workLn IsNot Nothing AndAlso answerLn IsNot Nothing Then
Dim workNofill As NoFill = workLn.Descendants(Of NoFill).FirstOrDefault
Dim answerNofill As NoFill = answerLn.Descendants(Of NoFill).FirstOrDefault
If workNofill Is Nothing Xor answerNofill Is Nothing Then
	Return False
End If
End If

' f:反転
Dim workEffectLst As EffectList = workSpPr.Descendants(Of EffectList).FirstOrDefault
Dim answerEffectLst As EffectList = answerSpPr.Descendants(Of EffectList).FirstOrDefault

' Of the effect list, only the reflection effect is examined.
If Not IsSameEffectList(workEffectLst, answerEffectLst) Then
Return False
End If

Return True
End Function

    ''' <summary>
''' 等しいプリセットジオメトリか検証する。
''' </summary>
''' <param name="workPrstGeom">作業対象</param>
''' <param name="answerPrstGeom">正答</param>
''' <returns>形状及び形状の参照が等しい場合にtrue、異なる場合にfalse</returns>
Private Function IsSamePresetGeometry(workPrstGeom As PresetGeometry, answerPrstGeom As PresetGeometry) As Boolean
' 形状
' Null同士の場合にtrueを返してしまう処理が呪いになってる
If workPrstGeom Is Nothing Xor answerPrstGeom Is Nothing Then
Return False
Else If workPrstGeom Is Nothing AndAlso answerPrstGeom Is Nothing Then
Return True
End If

' The preset shape name must match first. After that, adjustment values are compared only through
' the first shape guide of each geometry, so additional guides are not examined.
If Not IsSameVal_OpenXmlSimpleType(workPrstGeom.Preset, answerPrstGeom.Preset, Nothing) Then
Return False
End If

' 調整ハンドル
Dim workShapeGuide As ShapeGuide = workPrstGeom.Descendants(Of ShapeGuide).FirstOrDefault
Dim answerShapeGuide As ShapeGuide = answerPrstGeom.Descendants(Of ShapeGuide).FirstOrDefault
' When neither geometry carries a shape guide, the result is True on the preset name alone;
' otherwise both the formula and the guide name must match.
If workShapeGuide Is Nothing Xor answerShapeGuide Is Nothing Then
Return False
Else If workShapeGuide Is Nothing AndAlso answerShapeGuide Is Nothing Then
Return True
Else
If Not IsSameVal_OpenXmlSimpleType(workShapeGuide.Formula, answerShapeGuide.Formula, Nothing) Then
	Return False
End If
If Not IsSameVal_OpenXmlSimpleType(workShapeGuide.Name, answerShapeGuide.Name, Nothing) Then
	Return False
End If
Return True
End If
End Function

''' <summary>
''' 単色に塗りつぶした設定が等しいか検証する。
''' </summary>
''' <param name="workSolidFill">作業対象</param>
''' <param name="answerSolidFill">正答</param>
''' <returns>単色に塗りつぶされた設定が等しい場合にtrue、異なる場合にfalse</returns>
Private Function IsSameSolidFill(workSolidFill As SolidFill, answerSolidFill As SolidFill) As Boolean
' 単色に塗りつぶし
If workSolidFill Is Nothing Xor answerSolidFill Is Nothing Then
Return False
Else If workSolidFill Is Nothing AndAlso answerSolidFill Is Nothing Then
Return True
End If

' Elements reads only a direct RGB-hex color child. When neither fill has one, the fills count as
' equal without any other color form being looked at.
Dim workRgbColor As RgbColorModelHex = workSolidFill.Elements(Of RgbColorModelHex).FirstOrDefault
Dim answerRgbColor As RgbColorModelHex = answerSolidFill.Elements(Of RgbColorModelHex).FirstOrDefault
If workRgbColor Is Nothing Xor answerRgbColor Is Nothing Then
Return False
Else If workRgbColor Is Nothing AndAlso answerRgbColor Is Nothing Then
Return True
End If

' The hex value must match. Then a Shade modifier, if present on either side, must be present on
' both with the same value.
If Not IsSameVal_OpenXmlSimpleType(workRgbColor.Val, answerRgbColor.Val, Nothing) Then
Return False
End If

' 単色に塗りつぶし
Dim workShade As Shade = workRgbColor.Elements(Of Shade).FirstOrDefault
Dim answerShade As Shade = answerRgbColor.Elements(Of Shade).FirstOrDefault
If workShade Is Nothing Xor answerShade Is Nothing Then
Return False
Else If workShade Is Nothing AndAlso answerShade Is Nothing Then
Return True
Else
If Not IsSameVal_OpenXmlSimpleType(workShade.Val, answerShade.Val, Nothing) Then
	Return False
End If
Return True
End If
End Function

''' <summary>
''' Compares two effect lists by their reflection effect alone. A reflection missing on one side
''' fails, missing on both passes, and otherwise every reflection attribute read below must match,
''' each compared through IsSameVal_OpenXmlSimpleType with Nothing as its third argument.
''' </summary>
Private Function IsSameEffectList(workEffectLst As EffectList, answerEffectLst As EffectList) As Boolean

' f:形状の位置によって自動的に調整
If workEffectLst Is Nothing Xor answerEffectLst Is Nothing Then
Return False
Else If workEffectLst Is Nothing AndAlso answerEffectLst Is Nothing Then
Return True
End If

' Reflection is the typed child accessor of EffectList, so other effects such as shadow or glow
' never take part in the comparison.
Dim workReflection As DocumentFormat.OpenXml.Drawing.Reflection = workEffectLst.Reflection
Dim answerReflection As DocumentFormat.OpenXml.Drawing.Reflection = answerEffectLst.Reflection
If workReflection Is Nothing Xor answerReflection Is Nothing Then
Return False
Else If workReflection Is Nothing AndAlso answerReflection Is Nothing Then
Return True
End If

If Not IsSameVal_OpenXmlSimpleType(workReflection.Alignment, answerReflection.Alignment, Nothing) Then
Return False
End If

If Not IsSameVal_OpenXmlSimpleType(workReflection.BlurRadius, answerReflection.BlurRadius, Nothing) Then
Return False
End If

If Not IsSameVal_OpenXmlSimpleType(workReflection.Direction, answerReflection.Direction, Nothing) Then
Return False
End If

If Not IsSameVal_OpenXmlSimpleType(workReflection.Distance, answerReflection.Distance, Nothing) Then
Return False
End If

If Not IsSameVal_OpenXmlSimpleType(workReflection.EndPosition, answerReflection.EndPosition, Nothing) Then
Return False
End If

If Not IsSameVal_OpenXmlSimpleType(workReflection.RotateWithShape, answerReflection.RotateWithShape, Nothing) Then
Return False
End If

' x：半透明
If Not IsSameVal_OpenXmlSimpleType(workReflection.StartOpacity, answerReflection.StartOpacity, Nothing) Then
Return False
End If

If Not IsSameVal_OpenXmlSimpleType(workReflection.VerticalRatio, answerReflection.VerticalRatio, Nothing) Then
Return False
End If

Return True
End Function

End Class
