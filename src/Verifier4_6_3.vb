' Checks a Word document against an answer copy for a layout of two tables separated by one empty
' paragraph. VerifyInner first requires the table counts to match. It then checks that the element
' right after the first table is an empty paragraph and that the second table comes right after
' it. Finally it hands the second tables of both documents to IsSameTableString, which compares
' their text cell by cell.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_6_3
  Inherits AbstractWordprocessingDocumentVerifier

  Protected Overrides Function VerifyInner() As Boolean
    If WorkDocument.GetTables().Count <> AnswerDocument.GetTables().Count Then
      Return False
    End If

    Dim worktable As Table = WorkDocument.GetTables()(0)
    Dim worktableIndex As Integer = WorkDocument.Body.ChildElements.IndexOf(worktable)
    ' The body element right after the first table is cast to a paragraph and must have no
    ' children, so it is an empty separator.
    Dim workparagraph As Paragraph = DirectCast(WorkDocument.Body.ChildElements(worktableIndex + 1), Paragraph)
    If workparagraph.HasChildren Then
      Return False
    End If

    Dim workSecondTable As Table = WorkDocument.GetTables()(1)
    Dim workSecondTableIndex As Integer = WorkDocument.Body.ChildElements.IndexOf(workSecondTable)
    ' Example: if the first table is at body index 3, the second must be at index 5, leaving
    ' exactly the empty paragraph between them.
    If worktableIndex + 2 <> workSecondTableIndex Then
      Return False
    End If

    Dim answerSecondTable As Table = AnswerDocument.GetTables()(1)
    ' Only the second table's text is compared with the answer here; the first table's content is
    ' not checked.
    Return IsSameTableString(workSecondTable, answerSecondTable)
  End Function

  ''' <summary>
  ''' Returns False on the first mismatch in row count, cell count per row, or cell text.
  ''' </summary>
  Private Function IsSameTableString(worktable As Table, answertable As Table) As Boolean
    Dim workrows As IEnumerable(Of TableRow) = worktable.Elements(Of TableRow)()
    Dim answerrows As IEnumerable(Of TableRow) = answertable.Elements(Of TableRow)()
    If workrows.Count <> answerrows.Count Then
      Return False
    End If

    For idx As Integer = 0 To workrows.Count - 1
      Dim workrow As TableRow = workrows(idx)
      Dim answerrow As TableRow = answerrows(idx)

      Dim workcells As IEnumerable(Of TableCell) = workrow.Elements(Of TableCell)()
      Dim answercells As IEnumerable(Of TableCell) = answerrow.Elements(Of TableCell)()
      If workcells.Count <> answercells.Count Then
        Return False
      End If

      For idx2 As Integer = 0 To workcells.Count - 1
        Dim workcell As TableCell = workcells(idx2)
        Dim answercell As TableCell = answercells(idx2)

        ' All Text descendants of a cell are joined before comparing, so run splits and formatting
        ' are ignored: "Ab" plus "c" equals "Abc".
        Dim WorkTexts As IEnumerable(Of Text) = workcell.Descendants(Of Text)()
        Dim workbuffer As New System.Text.StringBuilder()
        For Each workText As Text In WorkTexts
          workbuffer.Append(workText.Text)
        Next

        Dim answerTexts As IEnumerable(Of Text) = answercell.Descendants(Of Text)()
        Dim answerbuffer As New System.Text.StringBuilder()
        For Each answerText As Text In answerTexts
          answerbuffer.Append(answerText.Text)
        Next

        If workbuffer.ToString() <> answerbuffer.ToString() Then
          Return False
        End If
      Next
    Next

    Return True
  End Function
End Class
