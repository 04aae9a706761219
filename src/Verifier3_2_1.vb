' Checks the background-removal settings on the work document's picture named "Picture 2". The
' picture must carry a BackgroundRemoval element. Its marquee values, packed into a Rectangle,
' must enclose the fixed OuterRectangle. Every foreground mark stroke must then pass
' IsPointInsideGeometry against the shared point list. VerifyInner runs these checks in that order
' and returns False at the first failed condition. CoordinateList builds the point list once, on
' first use, and hands the same instance to every later call.
Imports DocumentFormat.OpenXml.Office2010.Drawing
Imports DocumentFormat.OpenXml.Drawing.Pictures
Imports Zalrovan.Mos.Mos2016
Imports Zalrovan.Mos.Mos2016.Core
Imports System.Drawing

''' <summary>
'''  3.2.1の検証を実行する
''' </summary>
Public Class Verifier3_2_1
    Inherits AbstractWordprocessingDocumentVerifier


    ''' <summary>
    ''' Target area given as X, Y, Width, Height. By the Rectangle arithmetic it spans X from 9892
    ''' to 19892 and Y from 89892 to 182722, and the marquee rectangle must enclose all of it.
    ''' </summary>
    Private Shared OuterRectangle As New Rectangle(9892, 89892, 10000, 92830)

    ''' <summary>
    ''' Shared cache behind CoordinateList, so one list serves all instances of the verifier. It
    ''' stays Nothing until the property is first read.
    ''' </summary>
    Private Shared _coordinateList As List(Of Point)

    ''' <summary>
    ''' 座標を取得する
    ''' </summary>
    Private ReadOnly Property CoordinateList As List(Of Point)
        Get
            ' The 115 points below are added only on the first read. Later reads skip this block
            ' and return the cached list, so the order of the Add calls is the order in which the
            ' geometry check receives the points.
            If _coordinateList Is Nothing Then
                _coordinateList = New List(Of Point)
                _coordinateList.Add(New Point(59245, 47312))
                _coordinateList.Add(New Point(56415, 45591))
                _coordinateList.Add(New Point(53774, 44946))
                _coordinateList.Add(New Point(51321, 45161))
                _coordinateList.Add(New Point(48679, 46022))
                _coordinateList.Add(New Point(46981, 47312))
                _coordinateList.Add(New Point(43774, 48172))
                _coordinateList.Add(New Point(41887, 45161))
                _coordinateList.Add(New Point(39811, 48602))
                _coordinateList.Add(New Point(36792, 47742))
                _coordinateList.Add(New Point(35472, 46452))
                _coordinateList.Add(New Point(32453, 46452))
                _coordinateList.Add(New Point(30000, 45591))
                _coordinateList.Add(New Point(26792, 46452))
                _coordinateList.Add(New Point(24151, 48172))
                _coordinateList.Add(New Point(21321, 50108))
                _coordinateList.Add(New Point(18868, 53118))
                _coordinateList.Add(New Point(16604, 55914))
                _coordinateList.Add(New Point(14717, 59355))
                _coordinateList.Add(New Point(13774, 63011))
                _coordinateList.Add(New Point(13396, 67527))
                _coordinateList.Add(New Point(14151, 70753))
                _coordinateList.Add(New Point(16226, 72903))
                _coordinateList.Add(New Point(17736, 75699))
                _coordinateList.Add(New Point(19811, 76989))
                _coordinateList.Add(New Point(22453, 78495))
                _coordinateList.Add(New Point(25283, 79785))
                _coordinateList.Add(New Point(27358, 81075))
                _coordinateList.Add(New Point(29245, 83226))
                _coordinateList.Add(New Point(31509, 83871))
                _coordinateList.Add(New Point(33585, 83871))
                _coordinateList.Add(New Point(35849, 84731))
                _coordinateList.Add(New Point(37547, 86022))
                _coordinateList.Add(New Point(40000, 86452))
                _coordinateList.Add(New Point(43019, 86452))
                _coordinateList.Add(New Point(45849, 86022))
                _coordinateList.Add(New Point(48113, 84731))
                _coordinateList.Add(New Point(50943, 83441))
                _coordinateList.Add(New Point(52830, 83871))
                _coordinateList.Add(New Point(55094, 82366))
                _coordinateList.Add(New Point(56415, 81505))
                _coordinateList.Add(New Point(57925, 80645))
                _coordinateList.Add(New Point(59434, 79355))
                _coordinateList.Add(New Point(61509, 78710))
                _coordinateList.Add(New Point(62642, 77849))
                _coordinateList.Add(New Point(63962, 76989))
                _coordinateList.Add(New Point(64906, 76129))
                _coordinateList.Add(New Point(66226, 75054))
                _coordinateList.Add(New Point(66792, 73763))
                _coordinateList.Add(New Point(68113, 72043))
                _coordinateList.Add(New Point(69057, 70108))
                _coordinateList.Add(New Point(69811, 68817))
                _coordinateList.Add(New Point(70189, 66667))
                _coordinateList.Add(New Point(70189, 65376))
                _coordinateList.Add(New Point(70189, 63226))
                _coordinateList.Add(New Point(69811, 61935))
                _coordinateList.Add(New Point(69623, 60215))
                _coordinateList.Add(New Point(69057, 58280))
                _coordinateList.Add(New Point(68113, 56774))
                _coordinateList.Add(New Point(66981, 55269))
                _coordinateList.Add(New Point(66415, 53118))
                _coordinateList.Add(New Point(65283, 51828))
                _coordinateList.Add(New Point(64151, 50108))
                _coordinateList.Add(New Point(65472, 49892))
                _coordinateList.Add(New Point(66604, 50538))
                _coordinateList.Add(New Point(67925, 50753))
                _coordinateList.Add(New Point(69811, 51398))
                _coordinateList.Add(New Point(71321, 52688))
                _coordinateList.Add(New Point(72830, 53333))
                _coordinateList.Add(New Point(74151, 53548))
                _coordinateList.Add(New Point(75472, 53978))
                _coordinateList.Add(New Point(76981, 53978))
                _coordinateList.Add(New Point(78679, 53763))
                _coordinateList.Add(New Point(80189, 53333))
                _coordinateList.Add(New Point(82075, 52688))
                _coordinateList.Add(New Point(83396, 52043))
                _coordinateList.Add(New Point(84528, 51183))
                _coordinateList.Add(New Point(85849, 50538))
                _coordinateList.Add(New Point(87358, 49462))
                _coordinateList.Add(New Point(88302, 48817))
                _coordinateList.Add(New Point(90755, 47097))
                _coordinateList.Add(New Point(92264, 46022))
                _coordinateList.Add(New Point(93585, 44301))
                _coordinateList.Add(New Point(94528, 42796))
                _coordinateList.Add(New Point(94717, 41935))
                _coordinateList.Add(New Point(94906, 40645))
                _coordinateList.Add(New Point(94906, 39570))
                _coordinateList.Add(New Point(94906, 37634))
                _coordinateList.Add(New Point(94528, 35699))
                _coordinateList.Add(New Point(93774, 33763))
                _coordinateList.Add(New Point(92453, 32258))
                _coordinateList.Add(New Point(91321, 30753))
                _coordinateList.Add(New Point(89623, 29677))
                _coordinateList.Add(New Point(88491, 28817))
                _coordinateList.Add(New Point(86415, 27957))
                _coordinateList.Add(New Point(84151, 26882))
                _coordinateList.Add(New Point(80943, 27742))
                _coordinateList.Add(New Point(78679, 28602))
                _coordinateList.Add(New Point(76604, 27527))
                _coordinateList.Add(New Point(74717, 29032))
                _coordinateList.Add(New Point(73019, 28817))
                _coordinateList.Add(New Point(71698, 27957))
                _coordinateList.Add(New Point(69434, 27527))
                _coordinateList.Add(New Point(67547, 27957))
                _coordinateList.Add(New Point(65094, 28602))
                _coordinateList.Add(New Point(63585, 29677))
                _coordinateList.Add(New Point(61509, 31398))
                _coordinateList.Add(New Point(60000, 33548))
                _coordinateList.Add(New Point(59245, 35054))
                _coordinateList.Add(New Point(58679, 37419))
                _coordinateList.Add(New Point(58491, 39140))
                _coordinateList.Add(New Point(58491, 41075))
                _coordinateList.Add(New Point(59057, 43226))
                _coordinateList.Add(New Point(59811, 44516))
                _coordinateList.Add(New Point(60189, 46452))
            End If
            ' The same instance is returned on every read, so a caller that modified it would
            ' change the list for all later checks.
            Return _coordinateList
        End Get
    End Property

    ''' <summary>
    ''' 検証処理(内部)
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        ' Locates the work picture by the Name of its picture-level non-visual drawing properties.
        ' Only the first exact, case-sensitive match of "Picture 2" is used.
        Dim cnvprWork = WorkDocument.Body.Descendants(Of DocumentFormat.OpenXml.Drawing.Pictures.NonVisualDrawingProperties)().FirstOrDefault(Function(cnvpr) "Picture 2".Equals(cnvpr.Name.Value))
        ' With no such picture in the work document, the task counts as not done and nothing else
        ' is examined.
        If cnvprWork Is Nothing Then Return False
        ' The same name lookup is run on the answer document's body.
        Dim cnvprAnswer = AnswerDocument.Body.Descendants(Of DocumentFormat.OpenXml.Drawing.Pictures.NonVisualDrawingProperties)().FirstOrDefault(Function(cnvpr) "Picture 2".Equals(cnvpr.Name.Value))
        ' Climbs from the properties element to its enclosing Picture, so the descendant searches
        ' below stay within that one picture.
        Dim picWork = cnvprWork.Ancestors(Of Picture)().FirstOrDefault()
        Dim picAnswer = cnvprAnswer.Ancestors(Of Picture)().FirstOrDefault()
        Dim blipFillWork = picWork.Descendants(Of BlipFill)().FirstOrDefault()
        Dim blipFillAnswer = picAnswer.Descendants(Of BlipFill)().FirstOrDefault()
        ' BackgroundRemoval comes from the Office 2010 drawing namespace. It holds both the
        ' marquee bounds and the foreground mark strokes checked below.
        Dim backgroundRemovalWork = picWork.Descendants(Of BackgroundRemoval)().FirstOrDefault()
        Dim backgroundRemovalAnswer = picAnswer.Descendants(Of BackgroundRemoval)().FirstOrDefault()
        ' A picture without background removal fails before any marquee or coordinate value is
        ' read.
        If backgroundRemovalWork Is Nothing Then Return False
        ' 範囲の検証を実行
        Dim markedArea As New Rectangle(backgroundRemovalWork.MarqueeTop.Value, backgroundRemovalWork.MarqueeBottom.Value, backgroundRemovalWork.MarqueeLeft.Value, backgroundRemovalWork.MarqueeRight.Value)
        ' Rectangle.Contains requires the marquee rectangle to enclose OuterRectangle completely,
        ' edges included. The constructor above fills X, Y, Width and Height with top, bottom,
        ' left and right in that order. So this passes only when MarqueeTop <= 9892, MarqueeTop +
        ' MarqueeLeft >= 19892, MarqueeBottom <= 89892 and MarqueeBottom + MarqueeRight >= 182722.
        If Not markedArea.Contains(OuterRectangle) Then Return False

        ' 座標の検証を実行
        For Each foregroundMark In backgroundRemovalWork.Elements(Of ForegroundMark)()
            ' Each ForegroundMark is one stroke with two end points. Both coordinate pairs are
            ' copied into Points so that they can be tested together in one call.
            Dim firstCoordinate As New Point()
            firstCoordinate.X = foregroundMark.FirstXCoordinate.Value
            firstCoordinate.Y = foregroundMark.FirstYCoordinate.Value
            Dim secondCoordinate As New Point()
            secondCoordinate.X = foregroundMark.SecondXCoordinate.Value
            secondCoordinate.Y = foregroundMark.SecondYCoordinate.Value

            ' The first stroke that fails the test against the point list rejects the whole
            ' document. Strokes after it are not examined.
            If Not IsPointInsideGeometry(firstCoordinate, secondCoordinate, CoordinateList) Then Return False
        Next
        ' Reached when the marquee check passed and every stroke passed. A background removal with
        ' no foreground marks at all also ends here with True.
        Return True
    End Function
End Class
