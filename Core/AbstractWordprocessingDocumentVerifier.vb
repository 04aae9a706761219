Imports System.Drawing
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' How the exam program grades a task: practice mode, or the real exam.
''' </summary>
Public Enum VerifyMode
    Practice
    Real
End Enum

''' <summary>
''' Base of every task's verifier: compares the candidate's document (work) with the model
''' answer's document (answer), and holds the comparison helpers that the tasks share.
''' </summary>
Public MustInherit Class AbstractWordprocessingDocumentVerifier

    ''' <summary>The candidate's document.</summary>
    Protected Property WorkDocument As WordprocessingDocument

    ''' <summary>The model answer's document.</summary>
    Protected Property AnswerDocument As WordprocessingDocument

    ''' <summary>
    ''' The public entry of the exam program: opens both .docx files read-only, runs the check of
    ''' the mode and closes them. An exception from a check is logged and the task fails.
    ''' </summary>
    Public Function Verify(workFilePath As String, answerFilePath As String, mode As VerifyMode) As Boolean
        Try
            Using work = WordprocessingDocument.Open(workFilePath), answer = WordprocessingDocument.Open(answerFilePath)
                WorkDocument = work
                AnswerDocument = answer
                If mode = VerifyMode.Real Then
                    Return VerifyRealInner() AndAlso (Not IsNeedMistakeCheckAtReal OrElse VerifyInnerMistake())
                End If
                Return VerifyInner() AndAlso VerifyInnerMistake()
            End Using
        Catch ex As Exception
            LogUtility.WriteException(ex, TraceEventType.Error, Me.GetType().FullName)
            Return False
        Finally
            WorkDocument = Nothing
            AnswerDocument = Nothing
        End Try
    End Function

    ''' <summary>The check of the task in practice mode.</summary>
    Protected MustOverride Function VerifyInner() As Boolean

    ''' <summary>True when the work holds none of the mistakes that the task looks for.</summary>
    Protected Overridable Function VerifyInnerMistake() As Boolean
        Return True
    End Function

    ''' <summary>The check of the task in the real exam.</summary>
    Protected Overridable Function VerifyRealInner() As Boolean
        Return VerifyInner()
    End Function

    ''' <summary>Whether the real exam runs the mistake check too.</summary>
    Protected Overridable ReadOnly Property IsNeedMistakeCheckAtReal As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Absent on both sides is the same, absent on one side only is different. With an allowed
    ''' difference, numbers may differ by up to it.
    ''' </summary>
    Protected Function IsSameVal_OpenXmlSimpleType(a As OpenXmlSimpleType, b As OpenXmlSimpleType, Optional allowedDifference As Long? = Nothing) As Boolean
        Dim hasA = a IsNot Nothing AndAlso a.HasValue
        Dim hasB = b IsNot Nothing AndAlso b.HasValue
        If Not hasA OrElse Not hasB Then Return hasA = hasB
        If TypeOf a Is OnOffValue AndAlso TypeOf b Is OnOffValue Then
            Return DirectCast(a, OnOffValue).Value = DirectCast(b, OnOffValue).Value
        End If
        If a.InnerText = b.InnerText Then Return True
        Dim numberA, numberB As Decimal
        If Decimal.TryParse(a.InnerText, numberA) AndAlso Decimal.TryParse(b.InnerText, numberB) Then
            Return System.Math.Abs(numberA - numberB) <= If(allowedDifference, 0)
        End If
        Return False
    End Function

    Protected Function IsSameVal_OpenXmlSimpleType(Of T As OpenXmlSimpleType)(a As T, b As T, Optional allowedDifference As Long? = Nothing) As Boolean
        Return IsSameVal_OpenXmlSimpleType(CType(a, OpenXmlSimpleType), CType(b, OpenXmlSimpleType), allowedDifference)
    End Function

    ''' <summary>
    ''' Absent on both sides is the same, absent on one side only is different; otherwise the
    ''' elements are the same when their attributes, text and children are (see IsSame).
    ''' </summary>
    Protected Function IsSameVal_OpenXmlLeafElement(a As OpenXmlElement, b As OpenXmlElement) As Boolean
        Return IsSame(a, b)
    End Function

    Protected Function IsSameVal_OpenXmlLeafElement(Of T As OpenXmlElement)(a As T, b As T) As Boolean
        Return IsSame(a, b)
    End Function

    ''' <summary>
    ''' Same type, the same attributes (an on/off element without val is on), the same text of a
    ''' leaf text element (such as a position offset or an alignment) and the same children.
    ''' </summary>
    Protected Function IsSame(a As OpenXmlElement, b As OpenXmlElement) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return a Is b
        If a.GetType() IsNot b.GetType() Then Return False
        If TypeOf a Is OnOffType Then
            Dim onA = DirectCast(a, OnOffType).Val, onB = DirectCast(b, OnOffType).Val
            Return (onA Is Nothing OrElse onA.Value) = (onB Is Nothing OrElse onB.Value)
        End If
        Dim attributesA = a.GetAttributes().ToDictionary(Function(x) x.NamespaceUri & ":" & x.LocalName, Function(x) x.Value)
        Dim attributesB = b.GetAttributes()
        If attributesA.Count <> attributesB.Count Then Return False
        For Each attribute In attributesB
            Dim value As String = Nothing
            If Not attributesA.TryGetValue(attribute.NamespaceUri & ":" & attribute.LocalName, value) OrElse value <> attribute.Value Then Return False
        Next
        If TypeOf a Is OpenXmlLeafTextElement AndAlso a.InnerText <> b.InnerText Then Return False
        Return IsSameCollection(Of OpenXmlElement)(a.ChildElements, b.ChildElements, AddressOf IsSame)
    End Function

    ''' <summary>Same count, and each pair in order is the same by compare.</summary>
    Protected Function IsSameCollection(Of T)(a As IEnumerable(Of T), b As IEnumerable(Of T), compare As Func(Of T, T, Boolean)) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return a Is b
        Dim listA = a.ToList(), listB = b.ToList()
        If listA.Count <> listB.Count Then Return False
        For i = 0 To listA.Count - 1
            If Not compare(listA(i), listB(i)) Then Return False
        Next
        Return True
    End Function

    ''' <summary>Each margin may differ by up to its allowed difference.</summary>
    Protected Function ComparePageMargin(work As PageMargin, answer As PageMargin, top As Long, right As Long, bottom As Long, left As Long) As Boolean
        If work Is Nothing OrElse answer Is Nothing Then Return work Is answer
        Return IsSameVal_OpenXmlSimpleType(work.Top, answer.Top, top) AndAlso
            IsSameVal_OpenXmlSimpleType(work.Right, answer.Right, right) AndAlso
            IsSameVal_OpenXmlSimpleType(work.Bottom, answer.Bottom, bottom) AndAlso
            IsSameVal_OpenXmlSimpleType(work.Left, answer.Left, left)
    End Function

    ''' <summary>Line style, width, spacing, colour, shadow and 3-D frame of a border.</summary>
    Protected Function IsSameBorder(a As BorderType, b As BorderType) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return a Is b
        Return IsSameVal_OpenXmlSimpleType(a.Val, b.Val) AndAlso IsSameVal_OpenXmlSimpleType(a.Size, b.Size) AndAlso
            IsSameVal_OpenXmlSimpleType(a.Space, b.Space) AndAlso IsSameVal_OpenXmlSimpleType(a.Color, b.Color) AndAlso
            IsSameVal_OpenXmlSimpleType(a.Shadow, b.Shadow) AndAlso IsSameVal_OpenXmlSimpleType(a.Frame, b.Frame)
    End Function

    Protected Function IsSameParagraphBorders(a As ParagraphBorders, b As ParagraphBorders) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return a Is b
        Return IsSameBorder(a.TopBorder, b.TopBorder) AndAlso IsSameBorder(a.LeftBorder, b.LeftBorder) AndAlso
            IsSameBorder(a.BottomBorder, b.BottomBorder) AndAlso IsSameBorder(a.RightBorder, b.RightBorder) AndAlso
            IsSameBorder(a.BetweenBorder, b.BetweenBorder) AndAlso IsSameBorder(a.BarBorder, b.BarBorder)
    End Function

    ''' <summary>The text of the element's runs.</summary>
    Protected Function GetText(element As OpenXmlElement) As String
        Return String.Concat(element.Descendants(Of Text)().Select(Function(t) t.Text))
    End Function

    ''' <summary>The body's paragraphs, one line each.</summary>
    Protected Function GetText(document As WordprocessingDocument) As String
        Return String.Join(vbCrLf, document.Paragraphs.Where(Function(p) p.Source.Ancestors(Of Paragraph)().Count = 0).Select(Function(p) p.Text))
    End Function

    ''' <summary>True when both points lie inside the polygon.</summary>
    Protected Function IsPointInsideGeometry(first As Point, second As Point, polygon As List(Of Point)) As Boolean
        Return IsInsideGeometry(first, polygon) AndAlso IsInsideGeometry(second, polygon)
    End Function

    ''' <summary>True when the point lies inside the polygon (even-odd rule).</summary>
    Protected Function IsInsideGeometry(point As Point, polygon As List(Of Point)) As Boolean
        Dim inside = False
        Dim j = polygon.Count - 1
        For i = 0 To polygon.Count - 1
            Dim a = polygon(i), b = polygon(j)
            If (a.Y > point.Y) <> (b.Y > point.Y) AndAlso
                point.X < CDbl(b.X - a.X) * (point.Y - a.Y) / (b.Y - a.Y) + a.X Then inside = Not inside
            j = i
        Next
        Return inside
    End Function

End Class
