' Checks that the paragraph containing TargetParagraphText has the same indentation and
' paragraph-mark italic presence as in the answer document. In the work document, it must also sit
' after the first table and not after the paragraph containing AfterParagraphText. The style check
' compares work with answer, while both position checks use only the work document's body
' positions. Any failed check returns False at once.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_1_4

    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>対象段落のテキスト参照：段落設定</summary>
    ''' <remarks>因子：段落設定</remarks>
    Private Const TargetParagraphText = "※サンドペーパーは、粒度（番手）の数字が小さいほど目が粗く、"

    ''' <summary>後段落のテキスト参照：段落設定</summary>
    ''' <remarks>因子：段落設定</remarks>
    Private Const AfterParagraphText = "詳細な工程"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workTargetParagraph = WorkDocument.GetParagraph(TargetParagraphText, True, False, True)
        If workTargetParagraph Is Nothing Then
            Return False
        End If
        Dim answerTargetParagraph = AnswerDocument.GetParagraph(TargetParagraphText, True, False, True)

        'NOTE: 段落の順番もチェックしておく
        '因子1：段落スタイル
        If IsSameParagraphstyle(workTargetParagraph, answerTargetParagraph) = False Then
            Return False
        End If

        ' Body positions let the three elements be ordered: the target must come at or after the
        ' first table, and at or before the paragraph with AfterParagraphText.
        Dim workTargetParagraphIndex = WorkDocument.Body.IndexOf(workTargetParagraph)

        '因子2：段落位置
        Dim workTargetTable = WorkDocument.GetTables().FirstOrDefault()
        If workTargetTable Is Nothing Then
            Return False
        End If
        Dim workTargetTableIndex = WorkDocument.Body.IndexOf(workTargetTable)
        ' Example: with the table at position 4 and the target at 2, 2 < 4 holds, so the target is
        ' still above the table and the check fails.
        If workTargetParagraphIndex < workTargetTableIndex Then
            Return False
        End If

        '因子3：段落位置
        Dim workAfterParagraph = WorkDocument.GetParagraph(AfterParagraphText, True, False, True)
        If workAfterParagraph Is Nothing Then
            Return False
        End If
        Dim workAfterParagraphIndex = WorkDocument.Body.IndexOf(workAfterParagraph)
        ' The following paragraph must not come before the target, so moving the target past that
        ' paragraph also fails.
        If workAfterParagraphIndex < workTargetParagraphIndex Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' 2つの段落が段落スタイルであるかを確認する
    ''' </summary>
    Private Function IsSameParagraphstyle(workParagraph As Paragraph, answerParagraph As Paragraph) As Boolean
        ' Properties are compared only as deep as both sides have them. Matching absence at any
        ' level passes, while presence on only one side fails.
        Dim workPrProperties = workParagraph.ParagraphProperties
        Dim answerPrProperties = answerParagraph.ParagraphProperties
        If workPrProperties Is Nothing Xor answerPrProperties Is Nothing Then
            Return False
        End If
        If workPrProperties IsNot Nothing AndAlso answerPrProperties IsNot Nothing Then
            If workPrProperties.Indentation Is Nothing Xor answerPrProperties.Indentation Is Nothing Then
                Return False
            End If
            If workPrProperties.Indentation IsNot Nothing AndAlso answerPrProperties.Indentation IsNot Nothing Then
                ' Left, Hanging and HangingChars are compared. Other indentation attributes, such
                ' as FirstLine, are not examined.
                If Not Me.IsSameVal_OpenXmlSimpleType(workPrProperties.Indentation.Left, answerPrProperties.Indentation.Left, Nothing) Then
                    Return False
                End If
                If Not Me.IsSameVal_OpenXmlSimpleType(workPrProperties.Indentation.Hanging, answerPrProperties.Indentation.Hanging, Nothing) Then
                    Return False
                End If
                If Not Me.IsSameVal_OpenXmlSimpleType(workPrProperties.Indentation.HangingChars, answerPrProperties.Indentation.HangingChars, Nothing) Then
                    Return False
                End If
            End If
            If workPrProperties.ParagraphMarkRunProperties Is Nothing Xor answerPrProperties.ParagraphMarkRunProperties Is Nothing Then
                Return False
            End If
            If workPrProperties.ParagraphMarkRunProperties IsNot Nothing AndAlso answerPrProperties.ParagraphMarkRunProperties IsNot Nothing Then
                ' For the paragraph mark, only the presence of an Italic element is compared, not
                ' its Val. An Italic element switched off therefore still counts as present.
                Dim workItalic = workPrProperties.ParagraphMarkRunProperties.Elements(Of Italic).FirstOrDefault()
                Dim answerItalic = answerPrProperties.ParagraphMarkRunProperties.Elements(Of Italic).FirstOrDefault()
                If workItalic Is Nothing Xor answerItalic Is Nothing Then
                    Return False
                End If
            End If
        End If
        Return True
    End Function

End Class
