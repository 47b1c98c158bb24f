Imports Microsoft.Office.Core
Imports Microsoft.Office.Tools.Ribbon

''' <summary>
''' Opens Sheet1 with the given cells ("H16=支間部") in the stand-in host and hands it to the
''' customization, as the host does when the workbook opens.
''' </summary>
Friend Class Book
    Public ReadOnly Sheet As Excel.Worksheet
    Public ReadOnly Workbook As ThisWorkbook

    ''' <summary>
    ''' The cells are written only after ThisWorkbook is built; this works because the customization
    ''' holds this same Sheet object and reads it on each click.
    ''' </summary>
    Public Sub New(ByVal ParamArray cells() As String)
        Dim app As New Excel.Application
        Sheet = New Excel.Worksheet(app)
        Workbook = New ThisWorkbook(app, New Microsoft.Office.Tools.Excel.Factory, Sheet, New Excel.Worksheet(app))
        [Set](cells)
    End Sub

    Public Sub [Set](ByVal ParamArray cells() As String)
        For Each c As String In cells
            ' Splits at every "=" and keeps the first two parts, so "H18=" writes an empty string
            ' and any text after a second "=" is dropped.
            Cell(c.Split("="c)(0)).Value = c.Split("="c)(1)
        Next
    End Sub

    Public Function Cell(ByVal address As String) As Excel.Range
        ' Only one-letter columns work: "H16" gives row 16 and column Asc("H") - 64 = 8.
        Return Sheet.Cells(CInt(address.Substring(1)), Asc(address(0)) - 64)
    End Function

    Public Function Text(ByVal address As String) As String
        ' A cell that was never written reads as "", so tests compare text without checking for
        ' Nothing.
        Return If(CStr(Cell(address).Value), "")
    End Function

    Public Sub Click(ByVal label As String)
        ' Searches only the first group of the first tab; a label that matches no button clicks
        ' nothing and raises no error.
        For Each button As RibbonButton In Workbook.Ribbon.Tabs(0).Groups(0).Items
            If button.Label = label Then button.PerformClick()
        Next
    End Sub

    Public Function Shapes() As List(Of Excel.Shape)
        Return Enumerable.Range(1, Sheet.Shapes.Count).Select(Function(i) Sheet.Shapes.Item(i)).ToList()
    End Function
End Class

Public Class RibbonTests
    ' The comment's example: D13@250 compression, D16@125 tension, 220 mm slab, cover 35; a
    ' positive moment in H and a negative one in I.
    Private Shared ReadOnly Example() As String = {
        "E6=緑", "E7=青", "E8=赤",
        "H16=支間部", "H18=30", "H19=220", "H20=24", "H21=SD345", "H22=13", "H23=16", "H24=250", "H25=125", "H27=35",
        "I16=支点部", "I18=-30", "I19=220", "I20=24", "I21=SD345", "I22=13", "I23=16", "I24=250", "I25=125", "I27=35"}
    ' A section that passes every detail check: D16@200 compression, D16@125 tension.
    Private Shared ReadOnly Good() As String = {
        "H16=支間部", "H18=30", "H19=220", "H20=24", "H21=SD345", "H22=16", "H23=16", "H24=200", "H25=125", "H27=35"}
    ''' <summary>
    ''' &amp;HC0 is 192, so RGB(Red, 0, 0) is the font colour 192 that the tests expect on a bad
    ''' input.
    ''' </summary>
    Private Const Red As Integer = &HC0

    <Fact>
    Public Sub RibbonLoadsWithItsTabGroupAndButtons()
        ' Single throws unless the ribbon has exactly one tab, and the group must hold exactly
        ' these two labels in this order.
        Dim tab As RibbonTab = New Book().Workbook.Ribbon.Tabs.Single()

        Assert.Equal("zentaRix", tab.Label)
        Assert.Equal("道路橋RC床板の計算", tab.Groups.Single().Label)
        Assert.Equal({"計算開始", "シートのリセット"}, tab.Groups.Single().Items.Select(Function(b) b.Label))
        Assert.All(tab.Groups.Single().Items, Sub(b) Assert.NotNull(CType(b, RibbonButton).Image))
    End Sub

    <Fact>
    Public Sub CalculationWritesBothSectionsAndDrawsThem()
        Dim book As New Book(Example)
        book.Click("計算開始")

        For Each column As String In {"H", "I"}
            ' Rows 28 to 48 in order, the same for the positive moment in H and the negative one
            ' in I; numbers match to two decimal places, and text, including the empty row 43, is
            ' read through Text.
            Dim expected() As Object = {506.8, 1588.8, 41.5, 177.0, 15.0, 68.8436, 5711877.3, 242381.02, 5.2522, 8.0, "OK",
                                        123.772, 140.0, "OK", "NG", "", "OK", "NG", "OK", "NG", "OK"}
            For k As Integer = 0 To expected.Length - 1
                If TypeOf expected(k) Is Double Then
                    Assert.Equal(CDbl(expected(k)), CDbl(book.Cell(column & (28 + k)).Value), 2)
                Else
                    Assert.Equal(expected(k), book.Text(column & (28 + k)))
                End If
            Next
        Next
        Assert.NotEmpty(book.Text("K2")) : Assert.NotEmpty(book.Text("L2"))

        Dim shapes = book.Shapes()
        Dim rectangles = shapes.Where(Function(s) s.Type = MsoShapeType.msoAutoShape AndAlso s.AutoShapeType = MsoAutoShapeType.msoShapeRectangle).ToList()
        Assert.Equal(2, rectangles.Count)
        Assert.All(rectangles, Sub(s) Assert.Equal(RGB(190, 0, 0), s.Line.ForeColor.RGB))
        ' Nine tension bars at pitch 125 in 緑 and five compression bars at 250 in 青, per section.
        Assert.Equal(18, shapes.Where(Function(s) s.AutoShapeType = MsoAutoShapeType.msoShapeOval AndAlso s.Fill.ForeColor.RGB = RGB(0, 190, 0)).Count())
        Assert.Equal(10, shapes.Where(Function(s) s.AutoShapeType = MsoAutoShapeType.msoShapeOval AndAlso s.Fill.ForeColor.RGB = RGB(0, 0, 190)).Count())
        Dim texts = shapes.Where(Function(s) s.Type = MsoShapeType.msoTextBox).Select(Function(s) s.TextFrame.Characters().Text).ToList()
        Assert.Equal(2, texts.Where(Function(t) t = " 177").Count())
        ' Eight gaps of 125 make the 1000 in this text, which matches the nine tension bars; each
        ' section writes it once.
        Assert.Equal(2, texts.Where(Function(t) t = " 0 +  8@ 125 +  0 =  1000 ").Count())

        ' Below the result rows, and the second drawing right of all of the first.
        Assert.All(shapes, Sub(s) Assert.True(Math.Min(s.Top, s.Top + s.Height) >= book.Sheet.Cells(49, 1).Top))
        ' The second rectangle starts the second drawing: every shape added before it must end
        ' left of where every later shape begins, and Min and Max cover lines whose Width is
        ' negative.
        Dim second As Integer = shapes.IndexOf(rectangles(1))
        Assert.True(shapes.Take(second).Max(Function(s) Math.Max(s.Left, s.Left + s.Width)) <
                    shapes.Skip(second).Min(Function(s) Math.Min(s.Left, s.Left + s.Width)))

        ' Pitches of 50 mm and less, which only fail the detail checks: 26 compression bars at 40
        ' and 21 tension bars at 50, each bar in a place of its own.
        book.Set("H24=40", "I24=40", "H25=50", "I25=50")
        book.Click("計算開始")
        ' After the second click there are 26 compression bars (25 × 40 = 1000) and 21 tension
        ' bars (20 × 50 = 1000) per section, so two sections give 52 and 42 distinct Left values.
        Dim ovals = book.Shapes().Where(Function(s) s.AutoShapeType = MsoAutoShapeType.msoShapeOval).ToList()
        Assert.Equal(52, ovals.Where(Function(s) s.Fill.ForeColor.RGB = RGB(0, 0, 190)).Select(Function(s) s.Left).Distinct().Count())
        Assert.Equal(42, ovals.Where(Function(s) s.Fill.ForeColor.RGB = RGB(0, 190, 0)).Select(Function(s) s.Left).Distinct().Count())
    End Sub

    <Theory>
    <InlineData("H18", "", "L18", "M18", "数値を入力して下さい。")>
    <InlineData("H21", "SD390", "L21", "M21", "SD295またはSD345を入力して下さい。")>
    <InlineData("H22", "15", "L22", "M22", "該当する鉄筋径がありません。")>
    <InlineData("H20", "25", "L20", "M20", "該当する設計基準強度がありません。")>
    <InlineData("E6", "白", "F6", "G6", "色は、黒、赤、緑、青から選択して下さい。")>
    <InlineData("E12", "0.5", "F12", "G12", "文字高は1mm以上として下さい。")>
    Public Sub BadInputIsMarkedNgAndLeavesNoResults(address As String, value As String, mark As String, message As String, text As String)
        ' Starts from Good so that the one value set next is the only fault; an input in column H
        ' is marked in L with its message in M, and an input in column E in F and G.
        Dim book As New Book(Good)
        book.Set(address & "=" & value)
        book.Click("計算開始")

        ' The mark is "NG " with a trailing space, unlike the "NG" of a failed check in the result
        ' rows.
        Assert.Equal("NG ", book.Text(mark))
        Assert.Equal(text, book.Text(message))
        Assert.Equal(RGB(Red, 0, 0), book.Cell(address).Font.Color)
        ' A bad input stops the run before any result: H28, the first result row, stays empty and
        ' nothing is drawn.
        Assert.Equal("", book.Text("H28"))
        Assert.Empty(book.Shapes())
    End Sub

    <Theory>
    <InlineData("H18", "60", "H38", "NG")>
    <InlineData("H18", "45", "H41", "NG")>
    <InlineData("H24", "90", "H45", "NG")>
    <InlineData("H24", "250", "H45", "NG")>
    <InlineData("H25", "310", "H46", "NG")>
    <InlineData("H22", "13", "H47", "NG")>
    <InlineData("H27", "25", "H48", "NG")>
    <InlineData("H22", "22", "L22", "D22 は桁端の断面だけ使用できます。")>
    Public Sub ChecksTheStressesAndTheDetailRules(address As String, value As String, result As String, expected As String)
        Dim book As New Book(Good)
        book.Click("計算開始")
        ' Good passes H38, H41 and H42 and leaves no note in L22, so any NG after the change comes
        ' from the one value set.
        Assert.Equal({"OK", "OK", "OK"}, {book.Text("H38"), book.Text("H41"), book.Text("H42")})
        Assert.Equal("", book.Text("L22"))

        book.Set(address & "=" & value)
        book.Click("計算開始")
        Assert.Equal(expected, book.Text(result))
        ' H42 must read NG exactly when the expected failure lies in rows H45 to H48: for "H46"
        ' the right side is True, while for "H41", "H38" or "L22" it is False.
        Assert.Equal(result.StartsWith("H4") And result <> "H41", book.Text("H42") = "NG")
    End Sub

    <Fact>
    Public Sub CalculationAfterMendedInputLeavesNoOldMarks()
        Dim book As New Book(Good)
        ' Two faults in one run, one input in H and the colour in E6, so both kinds of mark are
        ' set before they are mended.
        book.Set("H18=", "E6=白")
        book.Click("計算開始")
        Assert.Equal("NG ", book.Text("L18"))

        book.Set("H18=30", "E6=赤")
        book.Click("計算開始")
        ' A clean second run must clear the old marks and messages, not merely skip writing new
        ' ones, and must set the marked fonts back to 0.
        For Each address As String In {"F6", "G6", "L18", "M18"}
            Assert.Equal("", book.Text(address))
        Next
        Assert.Equal(0, book.Cell("H18").Font.Color)
        Assert.Equal(0, book.Cell("E6").Font.Color)
        Assert.Equal("OK", book.Text("H38"))
    End Sub

    <Fact>
    Public Sub ResetClearsWhatARunLeftAndKeepsTheInputs()
        Dim book As New Book(Good)
        book.Set("H23=22")
        book.Click("計算開始")
        ' The marks that a run with errors leaves beside these results.
        For Each address As String In {"F12", "G12", "E12", "L25", "M25", "H25"}
            book.Set(address & "=NG")
            book.Cell(address).Font.Color = RGB(Red, 0, 0)
        Next
        Assert.NotEmpty(book.Shapes())

        book.Click("シートのリセット")

        For Each address As String In {"K2", "L2", "F12", "G12", "L23", "L25", "M25", "H28", "H38", "H48"}
            Assert.Equal("", book.Text(address))
        Next
        For Each address As String In {"E12", "H25", "H28", "H38"}
            Assert.Equal(0, book.Cell(address).Font.Color)
        Next
        Assert.Empty(book.Shapes())
        ' Reset keeps every input as typed, even the "NG" written into the input cells H25 and
        ' E12.
        Assert.Equal({"支間部", "30", "220", "22", "NG", "NG"}, {book.Text("H16"), book.Text("H18"), book.Text("H19"), book.Text("H23"), book.Text("H25"), book.Text("E12")})
    End Sub
End Class
