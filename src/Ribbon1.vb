' Adds an Excel ribbon tab with two buttons: one checks up to three reinforced concrete deck slab
' sections entered on Sheet1, and the other clears that sheet's output. A run resets the sheet,
' and IniSet restores the shared fields. InData1 then reads the drawing options, InData2 reads
' each section from columns H to J, and Slab_Cal computes each section's areas, neutral axis depth
' and stresses with the help of CalA and CalSca. Input problems found along the way go through
' OutCellErr, which marks the sheet and raises the shared counter iErr. Only if iErr is still zero
' does Slab_Out write results and Slab_Dwg draw each section as shapes. All state lives in class
' fields indexed 1 to 3 by section, and every stage reads and writes those same fields in that
' order.
Imports Microsoft.Office.Interop

Partial Public Class Ribbon1
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' Ribbon controls that InitializeComponent creates; WithEvents is what lets Button1_Click and
    ''' Button2_Click attach to them through Handles.
    ''' </summary>
    Friend WithEvents Tab1 As Microsoft.Office.Tools.Ribbon.RibbonTab
    Friend WithEvents Group1 As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents Button1 As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Button2 As Microsoft.Office.Tools.Ribbon.RibbonButton

#Region "定数定義"
    ''' <summary>
    ''' iErr counts the problems found in a run: OutCellErr, CalA, CalSca and FRivi add to it,
    ''' IniSet zeroes it, and Button1_Click and Slab_Cal stop producing output once it is nonzero.
    ''' The DumpOut helpers write nothing while iBug is 0.
    ''' </summary>
    Private iErr, iBug, iLicense As Integer
    ''' <summary>
    ''' Ten rows (0 to 9) of 47 two-character codes. Entry k in a row pairs with character k of the
    ''' 47-symbol alphabet used by FMont and FRivi. Entry 0 of each row is unused.
    ''' </summary>
    Private Mark(9, 47) As String
    ''' <summary>
    ''' Characters 1 to 47 of the same 47-symbol alphabet, one per element, filled by IniSet;
    ''' CreateRam draws its characters from here, so IniSet must run first. Element 0 stays empty.
    ''' </summary>
    Private NumaAlphb(47) As String
    Const Pi As Double = 3.14159265358979
    Const SIrate As Double = 9.80665  '重力換算係数
    ''' <summary>
    ''' Millimetres per typographic point (25.4 / 72). Dividing a length in mm by Dtpp gives points,
    ''' the unit of shape positions and font sizes; multiplying a cell's Top by it gives mm.
    ''' </summary>
    Const Dtpp As Single = 0.3527777 'Desktop Pt to Point
    ''' <summary>
    ''' Tolerance CalA adds before truncating a diameter, so a value a hair below a whole number,
    ''' such as 15.9995, still counts as 16.
    ''' </summary>
    Const Eps As Double = 0.001
#End Region
    ''' <summary>
    ''' iRowCal is the sheet row (49, set by IniSet) whose top edge anchors the drawings; iRowDebug
    ''' is the last Sheet2 row written by the DumpOut helpers.
    ''' </summary>
    Private iRowCal, iRowDebug As Integer
    ''' <summary>
    ''' Shared text of the cell being read, trimmed; every read overwrites it, so it only holds
    ''' meaning right after the Trim that fills it.
    ''' </summary>
    Private InBuff As String
    ''' <summary>
    ''' Colour names 1 to 3. Dcolor(1) colours the vDt bars, Dcolor(2) the vDc bars, and Dcolor(3)
    ''' the outline and dimension lines. IniSet sets the defaults and InData1 may replace them from
    ''' E6:E8.
    ''' </summary>
    Private Dcolor(3) As String

    Private SecName(3), CorN(3), vMat(3) As String
    ''' <summary>
    ''' Scale(1) is the drawing scale divisor: a 1000-wide strip is drawn 1000 / Scale(1) mm wide.
    ''' Scale(2) is the text height in mm. Both come from D12:E12, and 0 lets AutoScale fill in 23
    ''' and 2.
    ''' </summary>
    Private Scale(3), vM(3) As Double
    ''' <summary>
    ''' vdo, vSck, vDc, vDt, vPc, vPt and ve, like vM, are read by InData2. vb is fixed at 1000 by
    ''' IniSet, and Slab_Cal derives all the other numeric fields from these.
    ''' </summary>
    Private vdo(3), vSck(3), vDc(3), vDt(3), vPc(3), vPt(3), vb(3), ve(3) As Double
    Private vAsd(3), vAs(3), vdd(3), vd(3), vn(3), vx(3) As Double
    Private vKc(3), vKs(3), vSc(3), vSca(3), vSt(3), vSta(3) As Double

    ''' <summary>
    ''' vDj(k, i) counts how often section i breaks detailing rule k (1 to 5), as checked at the end
    ''' of Slab_Cal. Slab_Out reports each counter in row 43 + k and their sum in row 42.
    ''' </summary>
    Private vDj(5, 3) As Integer

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        ' MyClass.New runs this class's parameterless constructor, which builds the controls,
        ' before the ribbon joins the container that will dispose it.
        MyClass.New()

        If (container IsNot Nothing) Then
            container.Add(Me)
        End If
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New()
        ' The base must receive the ribbon factory before InitializeComponent runs, because every
        ' control there is created through Me.Factory.
        MyBase.New(Globals.Factory.GetRibbonFactory())

        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' The base Dispose in Finally runs even if disposing the designer container throws.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Ribbon1))
        Me.Tab1 = Me.Factory.CreateRibbonTab
        Me.Group1 = Me.Factory.CreateRibbonGroup
        Me.Button1 = Me.Factory.CreateRibbonButton
        Me.Button2 = Me.Factory.CreateRibbonButton
        Me.Tab1.SuspendLayout()
        Me.Group1.SuspendLayout()
        '
        'Tab1
        '
        Me.Tab1.ControlId.ControlIdType = Microsoft.Office.Tools.Ribbon.RibbonControlIdType.Office
        Me.Tab1.Groups.Add(Me.Group1)
        Me.Tab1.Label = "zentaRix"
        Me.Tab1.Name = "Tab1"
        '
        'Group1
        '
        Me.Group1.Items.Add(Me.Button1)
        Me.Group1.Items.Add(Me.Button2)
        Me.Group1.Label = "道路橋RC床板の計算"
        Me.Group1.Name = "Group1"
        '
        'Button1
        '
        Me.Button1.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.Button1.Image = CType(resources.GetObject("Button1.Image"), System.Drawing.Image)
        Me.Button1.Label = "計算開始"
        Me.Button1.Name = "Button1"
        Me.Button1.ShowImage = True
        '
        'Button2
        '
        Me.Button2.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.Button2.Image = CType(resources.GetObject("Button2.Image"), System.Drawing.Image)
        Me.Button2.Label = "シートのリセット"
        Me.Button2.Name = "Button2"
        Me.Button2.ShowImage = True
        '
        'Ribbon1
        '
        Me.Name = "Ribbon1"
        Me.RibbonType = "Microsoft.Excel.Workbook"
        Me.Tabs.Add(Me.Tab1)
        Me.Tab1.ResumeLayout(False)
        Me.Tab1.PerformLayout()
        Me.Group1.ResumeLayout(False)
        Me.Group1.PerformLayout()

    End Sub

#Region "リボンデザイナで定義"

    Private Sub Ribbon1_Load(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonUIEventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' Runs a full check. ResetSt goes first so that marks, results and shapes from an earlier run
    ''' do not mix with this one. IniSet then zeroes iErr and restores the defaults before any cell
    ''' is read. All three sections are read before any is calculated, so one run marks every bad
    ''' input on the sheet.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles Button1.Click
        Dim i As Integer
        Try

            '計算開始
            Call ResetSt()
            Call IniSet()
            Call InData1()
            ' InData2, Slab_Cal, Slab_Out and Slab_Dwg each skip a section whose name cell in row
            ' 16 is empty.
            For i = 1 To 3
                Call InData2(i)
            Next
            For i = 1 To 3
                Call Slab_Cal(i)
            Next
            ' On any error the NG marks that OutCellErr left are the answer: no results and no
            ' drawing.
            If iErr = 0 Then
                ' The drawings stand side by side below the result rows (from row iRowCal), a
                ' strip's width at the drawing scale plus 40 mm apart.
                Call AutoScale()
                For i = 1 To 3
                    Call Slab_Out(i)
                    ' Xo in mm: at the default scale 23, each strip is 1000 / 23 ≈ 43.5 mm wide,
                    ' so the sections start at 15, about 98.5 and about 182 mm. Yo is negative
                    ' because Slab_Dwg uses -Yo as the distance down the sheet: the top of row
                    ' iRowCal in points times Dtpp gives mm, plus 12 mm.
                    Call Slab_Dwg(i, 15 + (i - 1) * (1000 / Scale(1) + 40), -(Globals.Sheet1.Cells(iRowCal, 1).Top * Dtpp + 12))
                Next
            End If
        Catch ex As Exception
            ' Any exception from the calculation is shown to the user instead of reaching Excel.
            MessageBox.Show("予期しないエラーが発生しました。" & "[" & ex.Message & "]")
        End Try
    End Sub

    ''' <summary>
    ''' Clears what a run wrote and leaves the inputs on the sheet.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles Button2.Click
        Try

            'シートのリセット
            Call ResetSt()
        Catch ex As Exception
            MessageBox.Show("予期しないエラーが発生しました。" & "[" & ex.Message & "]")
        End Try
    End Sub
#End Region

#Region "変数等初期化"
    ''' <summary>
    ''' Restores every per-run field to its start value. Button1_Click calls it before reading
    ''' input, so values from a previous run never leak into a section that is now blank. It also
    ''' rebuilds the alphabet and the Mark table that FMont, FRivi and CreateRam read.
    ''' </summary>
    Private Sub IniSet()
        Dim i, j As Integer

        ' iErr must start at zero, because every later stage tests it or compares against a saved
        ' copy.
        iErr = 0 : iLicense = 0

        ' The drawings are placed from the top of row 49, just below the result and rule rows that
        ' end at row 48.
        iRowCal = 49 : iRowDebug = 0

        ' Defaults that stay in force for any of E6:E8 left blank.
        Dcolor(1) = "赤" : Dcolor(2) = "青" : Dcolor(3) = "黒"

        For i = 1 To 3
            Scale(i) = 0 : SecName(i) = "" : CorN(i) = ""
            vM(i) = 0 : vdo(i) = 0 : vSck(i) = 0 : vMat(i) = ""
            vDc(i) = 0 : vDt(i) = 0 : vPc(i) = 0 : vPt(i) = 0 : ve(i) = 0
        Next

        For i = 1 To 3
            ' vb, the strip width, is 1000 for every section, matching the 1000 used for the areas
            ' in Slab_Cal and the drawn strip in Slab_Dwg.
            vb(i) = 1000 : vAsd(i) = 0 : vAs(i) = 0
            vdd(i) = 0 : vd(i) = 0 : vn(i) = 0 : vx(i) = 0
            vKc(i) = 0 : vKs(i) = 0 : vSc(i) = 0 : vSca(i) = 0
            vSt(i) = 0 : vSta(i) = 0
            For j = 1 To 5
                vDj(j, i) = 0
            Next
        Next

        ' The same 47-character alphabet that FMont and FRivi spell out inline; position k here
        ' pairs with column k of Mark.
        For i = 1 To 47
            NumaAlphb(i) = Mid("0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ&@.-_*!#\/?", i, 1)
        Next

        ' Row No of Mark is the pair table that FMont and FRivi use for key No. Both directions
        ' read the same entries, so the table must stay identical for encoded text to decode back.
        Mark(0, 1) = "0B" : Mark(0, 2) = "0V" : Mark(0, 3) = "1G"
        Mark(0, 4) = "1I" : Mark(0, 5) = "1K" : Mark(0, 6) = "2R"
        Mark(0, 7) = "0P" : Mark(0, 8) = "0F" : Mark(0, 9) = "06"
        Mark(0, 10) = "23" : Mark(0, 11) = "0D" : Mark(0, 12) = "0I"
        Mark(0, 13) = "21" : Mark(0, 14) = "1H" : Mark(0, 15) = "0N"
        Mark(0, 16) = "0U" : Mark(0, 17) = "1O" : Mark(0, 18) = "28"
        Mark(0, 19) = "2L" : Mark(0, 20) = "1D" : Mark(0, 21) = "1V"
        Mark(0, 22) = "2E" : Mark(0, 23) = "2N" : Mark(0, 24) = "0Y"
        Mark(0, 25) = "11" : Mark(0, 26) = "12" : Mark(0, 27) = "1N"
        Mark(0, 28) = "1W" : Mark(0, 29) = "2F" : Mark(0, 30) = "2J"
        Mark(0, 31) = "1P" : Mark(0, 32) = "00" : Mark(0, 33) = "02"
        Mark(0, 34) = "04" : Mark(0, 35) = "0Q" : Mark(0, 36) = "1A"
        Mark(0, 37) = "1T" : Mark(0, 38) = "08" : Mark(0, 39) = "0R"
        Mark(0, 40) = "0G" : Mark(0, 41) = "1M" : Mark(0, 42) = "26"
        Mark(0, 43) = "20" : Mark(0, 44) = "1E" : Mark(0, 45) = "0K"
        Mark(0, 46) = "15" : Mark(0, 47) = "0M"

        Mark(1, 1) = "0V" : Mark(1, 2) = "20" : Mark(1, 3) = "05"
        Mark(1, 4) = "1Y" : Mark(1, 5) = "2R" : Mark(1, 6) = "27"
        Mark(1, 7) = "13" : Mark(1, 8) = "0Z" : Mark(1, 9) = "09"
        Mark(1, 10) = "26" : Mark(1, 11) = "0H" : Mark(1, 12) = "0S"
        Mark(1, 13) = "1I" : Mark(1, 14) = "2A" : Mark(1, 15) = "24"
        Mark(1, 16) = "0B" : Mark(1, 17) = "1H" : Mark(1, 18) = "1B"
        Mark(1, 19) = "14" : Mark(1, 20) = "2B" : Mark(1, 21) = "1M"
        Mark(1, 22) = "22" : Mark(1, 23) = "06" : Mark(1, 24) = "0N"
        Mark(1, 25) = "1F" : Mark(1, 26) = "11" : Mark(1, 27) = "2Q"
        Mark(1, 28) = "0C" : Mark(1, 29) = "2N" : Mark(1, 30) = "2L"
        Mark(1, 31) = "2J" : Mark(1, 32) = "18" : Mark(1, 33) = "2E"
        Mark(1, 34) = "17" : Mark(1, 35) = "0F" : Mark(1, 36) = "1D"
        Mark(1, 37) = "1T" : Mark(1, 38) = "16" : Mark(1, 39) = "02"
        Mark(1, 40) = "01" : Mark(1, 41) = "03" : Mark(1, 42) = "07"
        Mark(1, 43) = "19" : Mark(1, 44) = "1K" : Mark(1, 45) = "25"
        Mark(1, 46) = "1P" : Mark(1, 47) = "2O"

        Mark(2, 1) = "0V" : Mark(2, 2) = "0J" : Mark(2, 3) = "1G"
        Mark(2, 4) = "28" : Mark(2, 5) = "04" : Mark(2, 6) = "05"
        Mark(2, 7) = "0P" : Mark(2, 8) = "1K" : Mark(2, 9) = "2H"
        Mark(2, 10) = "1V" : Mark(2, 11) = "1O" : Mark(2, 12) = "0Z"
        Mark(2, 13) = "0I" : Mark(2, 14) = "01" : Mark(2, 15) = "26"
        Mark(2, 16) = "0Y" : Mark(2, 17) = "20" : Mark(2, 18) = "23"
        Mark(2, 19) = "0K" : Mark(2, 20) = "09" : Mark(2, 21) = "2F"
        Mark(2, 22) = "2C" : Mark(2, 23) = "0R" : Mark(2, 24) = "1P"
        Mark(2, 25) = "0G" : Mark(2, 26) = "1H" : Mark(2, 27) = "0B"
        Mark(2, 28) = "0M" : Mark(2, 29) = "0Q" : Mark(2, 30) = "2O"
        Mark(2, 31) = "1B" : Mark(2, 32) = "2J" : Mark(2, 33) = "2B"
        Mark(2, 34) = "1I" : Mark(2, 35) = "0D" : Mark(2, 36) = "15"
        Mark(2, 37) = "1D" : Mark(2, 38) = "11" : Mark(2, 39) = "27"
        Mark(2, 40) = "24" : Mark(2, 41) = "22" : Mark(2, 42) = "06"
        Mark(2, 43) = "0U" : Mark(2, 44) = "14" : Mark(2, 45) = "1E"
        Mark(2, 46) = "1F" : Mark(2, 47) = "17"

        Mark(3, 1) = "0X" : Mark(3, 2) = "0S" : Mark(3, 3) = "17"
        Mark(3, 4) = "1R" : Mark(3, 5) = "02" : Mark(3, 6) = "14"
        Mark(3, 7) = "07" : Mark(3, 8) = "19" : Mark(3, 9) = "29"
        Mark(3, 10) = "1X" : Mark(3, 11) = "1Y" : Mark(3, 12) = "05"
        Mark(3, 13) = "1D" : Mark(3, 14) = "1G" : Mark(3, 15) = "1V"
        Mark(3, 16) = "0P" : Mark(3, 17) = "2M" : Mark(3, 18) = "1S"
        Mark(3, 19) = "00" : Mark(3, 20) = "12" : Mark(3, 21) = "2G"
        Mark(3, 22) = "23" : Mark(3, 23) = "10" : Mark(3, 24) = "2H"
        Mark(3, 25) = "0J" : Mark(3, 26) = "1H" : Mark(3, 27) = "0B"
        Mark(3, 28) = "0M" : Mark(3, 29) = "0Q" : Mark(3, 30) = "2O"
        Mark(3, 31) = "1B" : Mark(3, 32) = "2J" : Mark(3, 33) = "2B"
        Mark(3, 34) = "1P" : Mark(3, 35) = "0D" : Mark(3, 36) = "15"
        Mark(3, 37) = "1J" : Mark(3, 38) = "0K" : Mark(3, 39) = "0L"
        Mark(3, 40) = "0R" : Mark(3, 41) = "25" : Mark(3, 42) = "26"
        Mark(3, 43) = "2C" : Mark(3, 44) = "2D" : Mark(3, 45) = "1Q"
        Mark(3, 46) = "0O" : Mark(3, 47) = "21"

        Mark(4, 1) = "0L" : Mark(4, 2) = "0S" : Mark(4, 3) = "17"
        Mark(4, 4) = "1R" : Mark(4, 5) = "02" : Mark(4, 6) = "14"
        Mark(4, 7) = "07" : Mark(4, 8) = "19" : Mark(4, 9) = "29"
        Mark(4, 10) = "1X" : Mark(4, 11) = "1Y" : Mark(4, 12) = "0E"
        Mark(4, 13) = "1D" : Mark(4, 14) = "1G" : Mark(4, 15) = "1W"
        Mark(4, 16) = "0P" : Mark(4, 17) = "2M" : Mark(4, 18) = "1S"
        Mark(4, 19) = "00" : Mark(4, 20) = "12" : Mark(4, 21) = "2G"
        Mark(4, 22) = "23" : Mark(4, 23) = "10" : Mark(4, 24) = "2H"
        Mark(4, 25) = "0J" : Mark(4, 26) = "1H" : Mark(4, 27) = "0B"
        Mark(4, 28) = "0M" : Mark(4, 29) = "0Q" : Mark(4, 30) = "2O"
        Mark(4, 31) = "1B" : Mark(4, 32) = "2J" : Mark(4, 33) = "2B"
        Mark(4, 34) = "05" : Mark(4, 35) = "0D" : Mark(4, 36) = "15"
        Mark(4, 37) = "2I" : Mark(4, 38) = "1V" : Mark(4, 39) = "2Q"
        Mark(4, 40) = "2E" : Mark(4, 41) = "1K" : Mark(4, 42) = "1J"
        Mark(4, 43) = "1I" : Mark(4, 44) = "1E" : Mark(4, 45) = "1Q"
        Mark(4, 46) = "1C" : Mark(4, 47) = "04"

        Mark(5, 1) = "0L" : Mark(5, 2) = "0S" : Mark(5, 3) = "1J"
        Mark(5, 4) = "1R" : Mark(5, 5) = "03" : Mark(5, 6) = "14"
        Mark(5, 7) = "07" : Mark(5, 8) = "2A" : Mark(5, 9) = "29"
        Mark(5, 10) = "1X" : Mark(5, 11) = "1Y" : Mark(5, 12) = "0E"
        Mark(5, 13) = "1D" : Mark(5, 14) = "1G" : Mark(5, 15) = "1W"
        Mark(5, 16) = "0P" : Mark(5, 17) = "2M" : Mark(5, 18) = "1S"
        Mark(5, 19) = "1U" : Mark(5, 20) = "12" : Mark(5, 21) = "2G"
        Mark(5, 22) = "23" : Mark(5, 23) = "10" : Mark(5, 24) = "2H"
        Mark(5, 25) = "0J" : Mark(5, 26) = "1H" : Mark(5, 27) = "0B"
        Mark(5, 28) = "17" : Mark(5, 29) = "0Q" : Mark(5, 30) = "2O"
        Mark(5, 31) = "1B" : Mark(5, 32) = "2J" : Mark(5, 33) = "2B"
        Mark(5, 34) = "05" : Mark(5, 35) = "0C" : Mark(5, 36) = "15"
        Mark(5, 37) = "2I" : Mark(5, 38) = "0M" : Mark(5, 39) = "0X"
        Mark(5, 40) = "0O" : Mark(5, 41) = "0F" : Mark(5, 42) = "0H"
        Mark(5, 43) = "1M" : Mark(5, 44) = "2D" : Mark(5, 45) = "20"
        Mark(5, 46) = "24" : Mark(5, 47) = "1V"

        Mark(6, 1) = "0L" : Mark(6, 2) = "0K" : Mark(6, 3) = "1J"
        Mark(6, 4) = "1R" : Mark(6, 5) = "03" : Mark(6, 6) = "14"
        Mark(6, 7) = "18" : Mark(6, 8) = "1Q" : Mark(6, 9) = "29"
        Mark(6, 10) = "0H" : Mark(6, 11) = "1Y" : Mark(6, 12) = "0E"
        Mark(6, 13) = "1D" : Mark(6, 14) = "1G" : Mark(6, 15) = "1W"
        Mark(6, 16) = "0P" : Mark(6, 17) = "0W" : Mark(6, 18) = "1S"
        Mark(6, 19) = "1U" : Mark(6, 20) = "12" : Mark(6, 21) = "2G"
        Mark(6, 22) = "23" : Mark(6, 23) = "10" : Mark(6, 24) = "2H"
        Mark(6, 25) = "0J" : Mark(6, 26) = "1H" : Mark(6, 27) = "00"
        Mark(6, 28) = "17" : Mark(6, 29) = "0Q" : Mark(6, 30) = "2O"
        Mark(6, 31) = "1B" : Mark(6, 32) = "2J" : Mark(6, 33) = "2B"
        Mark(6, 34) = "05" : Mark(6, 35) = "0C" : Mark(6, 36) = "15"
        Mark(6, 37) = "2I" : Mark(6, 38) = "2Q" : Mark(6, 39) = "26"
        Mark(6, 40) = "2F" : Mark(6, 41) = "1V" : Mark(6, 42) = "01"
        Mark(6, 43) = "0A" : Mark(6, 44) = "0N" : Mark(6, 45) = "0Y"
        Mark(6, 46) = "19" : Mark(6, 47) = "1K"

        Mark(7, 1) = "0L" : Mark(7, 2) = "0K" : Mark(7, 3) = "0D"
        Mark(7, 4) = "21" : Mark(7, 5) = "03" : Mark(7, 6) = "14"
        Mark(7, 7) = "18" : Mark(7, 8) = "20" : Mark(7, 9) = "29"
        Mark(7, 10) = "0H" : Mark(7, 11) = "1Y" : Mark(7, 12) = "0E"
        Mark(7, 13) = "1D" : Mark(7, 14) = "1G" : Mark(7, 15) = "1W"
        Mark(7, 16) = "0P" : Mark(7, 17) = "0W" : Mark(7, 18) = "1S"
        Mark(7, 19) = "1U" : Mark(7, 20) = "08" : Mark(7, 21) = "2G"
        Mark(7, 22) = "23" : Mark(7, 23) = "10" : Mark(7, 24) = "2H"
        Mark(7, 25) = "0J" : Mark(7, 26) = "1H" : Mark(7, 27) = "00"
        Mark(7, 28) = "17" : Mark(7, 29) = "0Q" : Mark(7, 30) = "2O"
        Mark(7, 31) = "1B" : Mark(7, 32) = "2J" : Mark(7, 33) = "2B"
        Mark(7, 34) = "05" : Mark(7, 35) = "0C" : Mark(7, 36) = "15"
        Mark(7, 37) = "2I" : Mark(7, 38) = "1R" : Mark(7, 39) = "1T"
        Mark(7, 40) = "1K" : Mark(7, 41) = "12" : Mark(7, 42) = "0R"
        Mark(7, 43) = "09" : Mark(7, 44) = "0I" : Mark(7, 45) = "0T"
        Mark(7, 46) = "19" : Mark(7, 47) = "1I"

        Mark(8, 1) = "0L" : Mark(8, 2) = "0K" : Mark(8, 3) = "0D"
        Mark(8, 4) = "0N" : Mark(8, 5) = "03" : Mark(8, 6) = "14"
        Mark(8, 7) = "1Z" : Mark(8, 8) = "20" : Mark(8, 9) = "19"
        Mark(8, 10) = "0H" : Mark(8, 11) = "1Y" : Mark(8, 12) = "0E"
        Mark(8, 13) = "1D" : Mark(8, 14) = "1G" : Mark(8, 15) = "1V"
        Mark(8, 16) = "0P" : Mark(8, 17) = "0W" : Mark(8, 18) = "1S"
        Mark(8, 19) = "1U" : Mark(8, 20) = "08" : Mark(8, 21) = "2G"
        Mark(8, 22) = "23" : Mark(8, 23) = "10" : Mark(8, 24) = "2H"
        Mark(8, 25) = "0J" : Mark(8, 26) = "1H" : Mark(8, 27) = "00"
        Mark(8, 28) = "17" : Mark(8, 29) = "0Q" : Mark(8, 30) = "2O"
        Mark(8, 31) = "1B" : Mark(8, 32) = "2J" : Mark(8, 33) = "2B"
        Mark(8, 34) = "05" : Mark(8, 35) = "0C" : Mark(8, 36) = "15"
        Mark(8, 37) = "2I" : Mark(8, 38) = "0O" : Mark(8, 39) = "18"
        Mark(8, 40) = "1A" : Mark(8, 41) = "1J" : Mark(8, 42) = "12"
        Mark(8, 43) = "1C" : Mark(8, 44) = "26" : Mark(8, 45) = "2Q"
        Mark(8, 46) = "2R" : Mark(8, 47) = "1X"

        Mark(9, 1) = "12" : Mark(9, 2) = "0K" : Mark(9, 3) = "01"
        Mark(9, 4) = "1F" : Mark(9, 5) = "04" : Mark(9, 6) = "14"
        Mark(9, 7) = "1Z" : Mark(9, 8) = "2C" : Mark(9, 9) = "0N"
        Mark(9, 10) = "0H" : Mark(9, 11) = "0Y" : Mark(9, 12) = "18"
        Mark(9, 13) = "1N" : Mark(9, 14) = "1G" : Mark(9, 15) = "1V"
        Mark(9, 16) = "0P" : Mark(9, 17) = "0V" : Mark(9, 18) = "1S"
        Mark(9, 19) = "1U" : Mark(9, 20) = "08" : Mark(9, 21) = "2G"
        Mark(9, 22) = "23" : Mark(9, 23) = "10" : Mark(9, 24) = "2H"
        Mark(9, 25) = "0J" : Mark(9, 26) = "1H" : Mark(9, 27) = "00"
        Mark(9, 28) = "03" : Mark(9, 29) = "0Q" : Mark(9, 30) = "2O"
        Mark(9, 31) = "1B" : Mark(9, 32) = "2J" : Mark(9, 33) = "2B"
        Mark(9, 34) = "05" : Mark(9, 35) = "0C" : Mark(9, 36) = "15"
        Mark(9, 37) = "2I" : Mark(9, 38) = "0L" : Mark(9, 39) = "1O"
        Mark(9, 40) = "17" : Mark(9, 41) = "1J" : Mark(9, 42) = "2E"
        Mark(9, 43) = "1A" : Mark(9, 44) = "0S" : Mark(9, 45) = "1X"
        Mark(9, 46) = "1D" : Mark(9, 47) = "1W"

    End Sub
#End Region


#Region "データインプット"
    ''' <summary>
    ''' Reads the drawing options: colours from E6:E8 into Dcolor(1 to 3), and the scale and text
    ''' height from D12 and E12. Blank cells keep the defaults. Each bad cell is marked through
    ''' OutCellErr, which raises iErr and later blocks all output.
    ''' </summary>
    Private Sub InData1()
        Dim i, j As Integer, sht As Excel.Worksheet

        Globals.Sheet1.Select()
        ' Selecting Sheet1 makes it the ActiveSheet; every reader and writer in this class follows
        ' the same select-then-ActiveSheet pattern.
        sht = Globals.ThisWorkbook.Application.ActiveSheet
        For i = 1 To 3
            j = 5 + i
            InBuff = Trim(sht.Cells(j, 5).Value)
            If InBuff <> "" Then
                ' Green is accepted as well, although no default uses it; SetColor knows all four
                ' names.
                If (InBuff <> "黒") And (InBuff <> "赤") And (InBuff <> "緑") And (InBuff <> "青") Then
                    Call OutCellErr(j, 5, "色は、黒、赤、緑、青から選択して下さい。")
                Else
                    Dcolor(i) = InBuff
                End If
            End If
        Next
        For i = 1 To 2
            j = 3 + i
            InBuff = Trim(sht.Cells(12, j).Value)
            If InBuff <> "" Then
                If IsNumeric(InBuff) Then
                    Scale(i) = Val(InBuff)
                    ' Only the text height has a lower bound of 1 mm; Scale(1) keeps any number
                    ' typed.
                    If i = 2 And Scale(i) < 1 Then
                        Call OutCellErr(12, j, "文字高は1mm以上として下さい。")
                    End If
                Else
                    Call OutCellErr(12, j, "数値を入力して下さい。")
                End If
            Else
                ' A blank cell gives 0, which AutoScale later replaces with its default.
                Scale(i) = 0
            End If
        Next
    End Sub
    ''' <summary>
    ''' Reads section i from column 7 + i: its name in row 16, then rows 18 to 25 and 27; row 26 is
    ''' not read. Each numeric cell must be present and numeric, and all but row 18 must also be
    ''' above zero. A failure is marked but reading goes on, so every bad cell of the section is
    ''' marked in one pass.
    ''' </summary>
    Private Sub InData2(i As Integer)

        Dim sht As Excel.Worksheet, j As Integer


        Globals.Sheet1.Select()
        sht = Globals.ThisWorkbook.Application.ActiveSheet

        j = i + 7
        InBuff = Trim(sht.Cells(16, j).Value)
        SecName(i) = InBuff
        ' An empty name leaves the section's fields at their IniSet values.
        If SecName(i) = "" Then
            Exit Sub
        End If
        ' Every section is treated as 非合成, so CalSca applies factor 1.
        CorN(i) = "非合成"

        InBuff = Trim(sht.Cells(18, j).Value)
        If InBuff <> "" Then
            If IsNumeric(InBuff) Then
                ' vM may be zero or negative. Slab_Cal uses only its magnitude, and Slab_Dwg uses
                ' its sign to choose which face the vDc bars are drawn near.
                vM(i) = Val(InBuff)
            Else
                Call OutCellErr(18, j, "数値を入力して下さい。")
            End If
        Else
            Call OutCellErr(18, j, "数値を入力して下さい。")
        End If

        InBuff = Trim(sht.Cells(19, j).Value)
        If InBuff <> "" Then
            If IsNumeric(InBuff) Then
                vdo(i) = Val(InBuff)
                If vdo(i) <= 0 Then
                    Call OutCellErr(19, j, ">0の値を入力して下さい。")
                End If
            Else
                Call OutCellErr(19, j, "数値を入力して下さい。")
            End If
        Else
            Call OutCellErr(19, j, "数値を入力して下さい。")
        End If

        InBuff = Trim(sht.Cells(20, j).Value)
        If InBuff <> "" Then
            If IsNumeric(InBuff) Then
                ' This check lets any positive value through, but CalSca later accepts only 24, 27
                ' or 30.
                vSck(i) = Val(InBuff)
                If vSck(i) <= 0 Then
                    Call OutCellErr(20, j, ">0の値を入力して下さい。")
                End If
            Else
                Call OutCellErr(20, j, "数値を入力して下さい。")
            End If
        Else
            Call OutCellErr(20, j, "数値を入力して下さい。")
        End If

        InBuff = Trim(sht.Cells(21, j).Value)
        vMat(i) = InBuff
        ' Only these two names are accepted, compared exactly after trimming, so a blank cell is
        ' also marked.
        If (vMat(i) <> "SD295") And (vMat(i) <> "SD345") Then
            Call OutCellErr(21, j, "SD295またはSD345を入力して下さい。")
        End If

        InBuff = Trim(sht.Cells(22, j).Value)
        If InBuff <> "" Then
            If IsNumeric(InBuff) Then
                ' CalA later rejects diameters it has no area for, and Slab_Cal marks this cell
                ' again if so.
                vDc(i) = Val(InBuff)
                If vDc(i) <= 0 Then
                    Call OutCellErr(22, j, ">0の値を入力して下さい。")
                End If
            Else
                Call OutCellErr(22, j, "数値を入力して下さい。")
            End If
        Else
            Call OutCellErr(22, j, "数値を入力して下さい。")
        End If

        InBuff = Trim(sht.Cells(23, j).Value)
        If InBuff <> "" Then
            If IsNumeric(InBuff) Then
                vDt(i) = Val(InBuff)
                If vDt(i) <= 0 Then
                    Call OutCellErr(23, j, ">0の値を入力して下さい。")
                End If
            Else
                Call OutCellErr(23, j, "数値を入力して下さい。")
            End If
        Else
            Call OutCellErr(23, j, "数値を入力して下さい。")
        End If

        InBuff = Trim(sht.Cells(24, j).Value)
        If InBuff <> "" Then
            If IsNumeric(InBuff) Then
                vPc(i) = Val(InBuff)
                If vPc(i) <= 0 Then
                    Call OutCellErr(24, j, ">0の値を入力して下さい。")
                End If
            Else
                Call OutCellErr(24, j, "数値を入力して下さい。")
            End If
        Else
            Call OutCellErr(24, j, "数値を入力して下さい。")
        End If

        InBuff = Trim(sht.Cells(25, j).Value)
        If InBuff <> "" Then
            If IsNumeric(InBuff) Then
                vPt(i) = Val(InBuff)
                If vPt(i) <= 0 Then
                    Call OutCellErr(25, j, ">0の値を入力して下さい。")
                End If
            Else
                Call OutCellErr(25, j, "数値を入力して下さい。")
            End If
        Else
            Call OutCellErr(25, j, "数値を入力して下さい。")
        End If


        InBuff = Trim(sht.Cells(27, j).Value)
        If InBuff <> "" Then
            If IsNumeric(InBuff) Then
                ' ve feeds both bar depths in Slab_Cal and the vDj(5) check for values below 30.
                ve(i) = Val(InBuff)
                If ve(i) <= 0 Then
                    Call OutCellErr(27, j, ">0の値を入力して下さい。")
                End If
            Else
                Call OutCellErr(27, j, "数値を入力して下さい。")

            End If
        Else
            Call OutCellErr(27, j, "数値を入力して下さい。")
        End If

    End Sub
    ''' <summary>
    ''' Turns section i's inputs into steel areas per 1000 of width, bar depths, the neutral axis
    ''' depth vx, the factors vKc and vKs and the two stresses, then counts rule breaks in vDj. A
    ''' nonzero iErr from input or from any section stops it before the stress part, leaving those
    ''' results at 0.
    ''' </summary>
    Private Sub Slab_Cal(ByVal i As Integer)
        Dim j, iE As Integer
        Dim sht As Excel.Worksheet

        If SecName(i) = "" Then
            Exit Sub
        End If

        j = i + 7
        ' CalA reports an unknown diameter only by raising iErr, so the count is saved before the
        ' call and compared after it. OutCellErr then marks the cell and raises iErr once more.
        iE = iErr
        Call CalA(vDc(i), vAsd(i))
        If iE <> iErr Then
            Call OutCellErr(22, j, "該当する鉄筋径がありません。")
        End If
        ' Area per bar times bars per 1000 of width: diameter 16 at pitch 125 gives 198.6 × 1000 /
        ' 125 = 1588.8.
        vAsd(i) = vAsd(i) * 1000.0 / vPc(i)

        iE = iErr
        Call CalA(vDt(i), vAs(i))
        If iE <> iErr Then
            Call OutCellErr(23, j, "該当する鉄筋径がありません。")
        End If
        vAs(i) = vAs(i) * 1000.0 / vPt(i)

        ' vdd is the depth of the vDc bar centres, ve plus half the diameter. vd is the depth of
        ' the vDt bar centres from the same face. Example: depth 220, ve 35 and diameters 16 and
        ' 19 give vdd = 43 and vd = 220 − 44.5 = 175.5.
        vdd(i) = ve(i) + vDc(i) / 2.0
        vd(i) = vdo(i) - (ve(i) + vDt(i) / 2.0)

        ' vn is 15 for every section.
        vn(i) = 15.0

        ' With a failed CalA an area would stay at 0, and vx could come out 0 while the vKc
        ' formula divides by it; stopping here avoids that.
        If iErr <> 0 Then
            Exit Sub
        End If

        ' Positive root of vb·x²/2 + vn(vAs + vAsd)·x − vn(vd·vAs + vdd·vAsd) = 0. Example: vAs =
        ' 1910 (19 at 150), vAsd = 662 (16 at 300), vd = 175.5, vdd = 43. Then vn(vAs + vAsd)/vb =
        ' 38.58, the square root is √(1488.4 + 10910.1) ≈ 111.35, and vx ≈ 72.8.
        vx(i) = (-vn(i) * (vAs(i) + vAsd(i)) / vb(i) + Math.Sqrt((vn(i) * (vAs(i) + vAsd(i)) / vb(i)) ^ 2 +
                                                      2 * vn(i) / vb(i) * (vd(i) * vAs(i) + vdd(i) * vAsd(i))))

        ' vKc is the factor for which the face stress equals |vM|·1000² / vKc. It is the moment of
        ' the concrete block about the vDt bars plus the vAsd bars' share, scaled by the strain
        ' ratio (vx − vdd) / vx. With the numbers above: about 5.50e6 + 0.54e6 ≈ 6.04e6.
        vKc(i) = vb(i) * vx(i) / 2 * (vd(i) - vx(i) / 3) + vn(i) * vAsd(i) * (vx(i) - vdd(i)) / vx(i) * (vd(i) - vdd(i))
        ' Because vKs = vKc·vx / (vn(vd − vx)), the result is vSt = vSc·vn(vd − vx) / vx. Above,
        ' that makes vSt about 15 × 102.7 / 72.8 ≈ 21.2 times vSc.
        vKs(i) = vx(i) / (vn(i) * (vd(i) - vx(i))) * vKc(i)

        ' vM is multiplied by 1000² and only its magnitude counts: vM = 30 with vKc ≈ 6.04e6 gives
        ' vSc ≈ 4.97.
        vSc(i) = Math.Abs(vM(i)) * 1000 ^ 2 / vKc(i)
        ' The same count-before-and-after test as for CalA, here for an unlisted design strength.
        iE = iErr
        Call CalSca(CorN(i), vSck(i), vSca(i))

        If iE <> iErr Then
            Call OutCellErr(20, j, "該当する設計基準強度がありません。")
        End If

        vSt(i) = Math.Abs(vM(i)) * 1000 ^ 2 / vKs(i)
        ' The allowable steel stress is 140 for every section.
        vSta(i) = 140.0

        'チェック
        If (vDc(i) <> 13) And (vDc(i) <> 16) And (vDc(i) <> 19) And (vDc(i) <> 22) Then
            ' Rule 1: each diameter that is not exactly 13, 16, 19 or 22 adds one. CalA truncates,
            ' so 13.5 gets the area for 13 and passes there, but it is counted here.
            vDj(1, i) = vDj(1, i) + 1
        End If
        If (vDt(i) <> 13) And (vDt(i) <> 16) And (vDt(i) <> 19) And (vDt(i) <> 22) Then
            vDj(1, i) = vDj(1, i) + 1
        End If
        Globals.Sheet1.Select()
        sht = Globals.ThisWorkbook.Application.ActiveSheet
        ' The notes go to L22 and L23, which all three sections share, so one note covers any
        ' section using 22.
        If vDc(i) = 22 Then
            sht.Cells(22, 12).Value = "D22 は桁端の断面だけ使用できます。"
            sht.Cells(22, 12).Font.color = RGB(0, 0, 192)
        End If
        If vDt(i) = 22 Then
            sht.Cells(23, 12).Value = "D22 は桁端の断面だけ使用できます。"
            sht.Cells(23, 12).Font.color = RGB(0, 0, 192)
        End If

        If vPc(i) < 100.0 Then
            ' Rule 2: the vPc pitch must lie between 100 and 300 and must not exceed vdo. Each
            ' breach adds one, so this counter can reach 2.
            vDj(2, i) = vDj(2, i) + 1
        End If
        If vPc(i) > 300.0 Then
            vDj(2, i) = vDj(2, i) + 1
        End If
        If vPc(i) > vdo(i) Then
            vDj(2, i) = vDj(2, i) + 1
        End If
        If vPt(i) < 100.0 Then
            ' Rule 3: the vPt pitch must lie between 100 and 300.
            vDj(3, i) = vDj(3, i) + 1
        End If
        If vPt(i) > 300.0 Then
            vDj(3, i) = vDj(3, i) + 1
        End If

        If vAsd(i) < vAs(i) / 2.0 Then
            ' Rule 4: vAsd must be at least half of vAs; the example's 662 against 1910 adds one.
            vDj(4, i) = vDj(4, i) + 1
        End If

        If ve(i) < 30.0 Then
            ' Rule 5: ve must be at least 30.
            vDj(5, i) = vDj(5, i) + 1
        End If

    End Sub

#End Region


#Region "計算部"
    ''' <summary>
    ''' Gives the area of one bar for its diameter; an unknown diameter leaves A unchanged and
    ''' raises iErr. Int(Dia + Eps) truncates, so any diameter from 12.999 to just under 13.999 maps
    ''' to 13 and gets 126.7. The Object parameters make the arithmetic late-bound.
    ''' </summary>
    Private Sub CalA(ByVal Dia As Object, ByRef A As Object)

        If Int(Dia + Eps) = 13 Then
            A = 126.7
        ElseIf Int(Dia + Eps) = 16 Then
            A = 198.6
        ElseIf Int(Dia + Eps) = 19 Then
            A = 286.5
        ElseIf Int(Dia + Eps) = 22 Then
            A = 387.1
        Else
            iErr = iErr + 1
        End If

    End Sub
    ''' <summary>
    ''' Allowable concrete stress: strengths 24, 27 and 30 give 8, 9 and 10, times c. The factor c
    ''' is 1 for 非合成 and 6/7 for 合成, so 合成 at 27 gives about 7.71. Any other strength leaves Sca
    ''' unchanged and raises iErr. A CorN matching neither name leaves c, and so Sca, at 0.
    ''' </summary>
    Private Sub CalSca(ByVal CorN As Object, ByVal Sck As Object, ByRef Sca As Object)
        Dim c As Double

        If CorN = "非合成" Then
            c = 1.0
        ElseIf CorN = "合成" Then
            c = 6.0 / 7
        End If
        If Sck = 24 Then
            Sca = 8 * c
        ElseIf Sck = 27 Then
            Sca = 9 * c
        ElseIf Sck = 30 Then
            Sca = 10 * c
        Else
            iErr = iErr + 1
        End If

    End Sub

#End Region

#Region "計算結果出力"
    ''' <summary>
    ''' Writes section i's results into its column, rows 28 to 48, with OK in blue and NG in red.
    ''' The date and time go to K2 and L2 on every call, before the empty-section test, so they
    ''' appear even when no section is named.
    ''' </summary>
    Private Sub Slab_Out(ByVal i As Integer)
        Dim j, n, k As Integer
        Dim sht As Excel.Worksheet
        '--------------
        Globals.Sheet1.Select()
        sht = Globals.ThisWorkbook.Application.ActiveSheet
        Dim today As Date = Date.Now
        sht.Cells(2, 11).Value = today.ToLongDateString
        sht.Cells(2, 12).Value = today.ToLongTimeString
        '---------------
        If SecName(i) = "" Then
            Exit Sub
        End If

        j = i + 7

        sht.Cells(28, j).Value = vAsd(i)
        sht.Cells(29, j).Value = vAs(i)
        sht.Cells(30, j).Value = vdd(i)
        sht.Cells(31, j).Value = vd(i)
        sht.Cells(32, j).Value = vn(i)
        sht.Cells(33, j).Value = vx(i)
        sht.Cells(34, j).Value = vKc(i)
        sht.Cells(35, j).Value = vKs(i)
        sht.Cells(36, j).Value = vSc(i)
        sht.Cells(37, j).Value = vSca(i)
        ' NG only when the stress exceeds the allowable; equal values pass.
        If vSc(i) > vSca(i) Then
            With sht.Cells(38, j)
                .Value = "NG"
                .Font.Color = RGB(220, 0, 0)
            End With
        Else
            With sht.Cells(38, j)
                .Value = "OK"
                .Font.Color = RGB(0, 0, 220)

            End With
        End If

        sht.Cells(39, j).Value = vSt(i)
        sht.Cells(40, j).Value = vSta(i)
        If vSt(i) > vSta(i) Then
            With sht.Cells(41, j)
                .Value = "NG"
                .Font.Color = RGB(220, 0, 0)
            End With
        Else
            With sht.Cells(41, j)
                .Value = "OK"
                .Font.Color = RGB(0, 0, 220)
            End With
        End If

        ' Row 42 sums the five vDj counters and shows NG if any rule was broken.
        n = 0
        For k = 1 To 5
            n = n + vDj(k, i)
        Next

        If n <> 0 Then
            With sht.Cells(42, j)
                .Value = "NG"
                .Font.Color = RGB(220, 0, 0)
            End With
        Else
            With sht.Cells(42, j)
                .Value = "OK"
                .Font.Color = RGB(0, 0, 220)
            End With

        End If
        ' Rows 44 to 48 give one verdict per rule k; row 43 is not written.
        For k = 1 To 5
            If vDj(k, i) <> 0 Then
                With sht.Cells(43 + k, j)
                    .Value = "NG"
                    .Font.Color = RGB(220, 0, 0)
                End With
            Else
                With sht.Cells(43 + k, j)
                    .Value = "OK"
                    .Font.Color = RGB(0, 0, 220)
                End With
            End If
        Next

    End Sub
    ''' <summary>
    ''' Draws section i as a 1000-wide strip at 1 : Scale(1), with its bars, depth dimensions and
    ''' pitch labels. Its top-left corner sits Xo mm from the sheet's left edge and −Yo mm from its
    ''' top. Points are first stored in mXa/mYa, then shapes are drawn between them. The sign of vM
    ''' chooses one of two mirrored layouts.
    ''' </summary>
    Private Sub Slab_Dwg(ByVal i As Integer,
                         ByVal Xo As Double, ByVal Yo As Double)
        Dim j As Single
        Dim sht As Excel.Worksheet
        Dim mX As Double
        Dim mWs, mDc, mDct As Single
        Dim mR, mG, mB, mR1, mG1, mB1, mRw, mGw, mBw As Single
        Dim mXa(60) As Single
        Dim mYa(60) As Single
        Dim mnc, mne As Single

        Dim mpi, mpe, mpit, mpet As Single
        '--------------
        Globals.Sheet1.Select()
        sht = Globals.ThisWorkbook.Application.ActiveSheet

        ' AutoScale runs before any scaled length is computed, so a blank scale or text height
        ' never reaches the divisions below.
        Call AutoScale()
        mnc = 0 : mne = 0
        For j = 1 To 60
            mXa(j) = 0 : mYa(j) = 0
        Next
        If SecName(i) = "" Then
            Exit Sub
        End If

        ' A zero or negative moment shifts the drawing 5 mm to the right.
        If vM(i) > 0 Then
            mX = Xo
        Else
            mX = Xo + 5
        End If

        ' Points 1 and 2 are the top corners and points 3 and 4 the bottom corners, vdo / Scale(1)
        ' mm lower; sheet Y grows downward.
        mXa(1) = mX / Dtpp
        mYa(1) = -Yo / Dtpp
        mXa(2) = (mX + 1000 / Scale(1)) / Dtpp
        mYa(2) = mYa(1)
        mXa(3) = mXa(1)
        mYa(3) = (-Yo + vdo(i) / Scale(1)) / Dtpp

        mXa(4) = mXa(2)
        mYa(4) = mYa(3)

        mXa(5) = mXa(1)
        ' Points 5 to 8 lie 6 mm above the top face and 6 mm below the bottom face, where the
        ' pitch dimension lines go.
        mYa(5) = -(Yo + 6) / Dtpp

        mXa(6) = mXa(2)
        mYa(6) = mYa(5)

        mXa(7) = mXa(1)
        mYa(7) = mYa(3) + 6 / Dtpp

        mXa(8) = mXa(4)
        mYa(8) = mYa(7)

        mWs = 1000 / Scale(1) / Dtpp
        mDct = vdo(i) / Scale(1) / Dtpp
        ' Whole pitches in 1000 and the equal end spaces left over: pitch 150 gives 6 pitches, end
        ' spaces (1000 − 900) / 2 = 50, and 7 bars at 50, 200, …, 950.
        mnc = Int(1000 / vPc(i))
        mpi = (1000 - mnc * vPc(i)) / 2
        mpit = mpi / Scale(1) / Dtpp        '圧縮のかぶりの寸法
        mne = Int(1000 / vPt(i))
        mpe = (1000 - mne * vPt(i)) / 2
        mpet = mpe / Scale(1) / Dtpp
        ' Grows the point arrays to fit both bar rows. With small pitches they outgrow the first
        ' 60 slots: pitch 100 for both rows needs slot 61.
        ReDim Preserve mXa(41 + mnc + mne), mYa(41 + mnc + mne)


        ' mR1/mG1/mB1 colour the vDt bars, mRw/mGw/mBw the vDc bars, and mR/mG/mB the outline and
        ' all dimension lines.
        Call SetColor(Dcolor(1), mR1, mG1, mB1)

        Call SetColor(Dcolor(2), mRw, mGw, mBw)


        Call SetColor(Dcolor(3), mR, mG, mB)

        If vM(i) > 0 Then
            ' 11.338586 points equal 4 / Dtpp, so this dimension line sits 4 mm outside the strip;
            ' 22.677172 further down equals 8 mm.
            mXa(11) = mXa(1) - 11.338586F
            mYa(11) = mYa(1)

            mXa(12) = mXa(11)
            mYa(12) = mYa(3)



            mXa(13) = mXa(2) + 11.338586F
            mYa(13) = mYa(1)

            mXa(14) = mXa(13)
            ' A positive moment puts point 14 at the vDc bar row, vdd below the top face, and
            ' point 16 at the vDt bar row, vd below it. The vdd and vd dimensions stand right of
            ' the strip, at points 13 and 15.
            mYa(14) = mYa(1) + vdd(i) / Scale(1) / Dtpp

            mXa(15) = mXa(2) + 22.677172F
            mYa(15) = mYa(1)

            mXa(16) = mXa(15)
            mYa(16) = mYa(1) + vd(i) / Scale(1) / Dtpp

            ' Compression bars fill mXa(21 .. 21 + mnc); the tension bars follow at 41 + mnc ..
            ' 41 + mnc + mne, so the two never share a slot whatever the pitches.
            mXa(21) = mXa(1) + mpit
            mYa(21) = mYa(14)
            For j = 1 To mnc
                mXa(21 + j) = mXa(21) + j * vPc(i) / Scale(1) / Dtpp
                mYa(21 + j) = mYa(14)

            Next

            mXa(41 + mnc) = mXa(1) + mpet
            mYa(41 + mnc) = mYa(16)
            For j = 1 To mne
                mXa(41 + mnc + j) = mXa(41 + mnc) + j * vPt(i) / Scale(1) / Dtpp
                mYa(41 + mnc + j) = mYa(16)
            Next

            ' The outline has no fill, so the bars and lines stay visible.
            With sht.Shapes.AddShape(Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle, mXa(1), mYa(1), mWs, mDct)
                .Line.Weight = 0.5
                .Line.ForeColor.RGB = RGB(mR, mG, mB)
                .Fill.Visible = Microsoft.Office.Core.MsoTriState.msoFalse
            End With

            mDc = vDc(i) / Scale(1) / Dtpp
            ' mnc + 1 bars, one after each end space and each pitch. Each is centred on its point
            ' with a diameter of vDc / Scale(1) mm.
            For j = 1 To (mnc + 1)
                With sht.Shapes.AddShape(Microsoft.Office.Core.MsoAutoShapeType.msoShapeOval,
                                         mXa(20 + j) - mDc / 2, mYa(20 + j) - mDc / 2, mDc, mDc)
                    .Line.Weight = 1
                    .Line.ForeColor.RGB = RGB(mRw, mGw, mBw)
                    .Fill.Visible = Microsoft.Office.Core.MsoTriState.msoTrue
                    .Fill.ForeColor.RGB = RGB(mRw, mGw, mBw)

                End With
            Next


            mDc = vDt(i) / Scale(1) / Dtpp
            For j = 1 To (mne + 1)
                With sht.Shapes.AddShape(Microsoft.Office.Core.MsoAutoShapeType.msoShapeOval,
                                         mXa(40 + mnc + j) - mDc / 2, mYa(40 + mnc + j) - mDc / 2, mDc, mDc)
                    .Line.Weight = 1
                    .Line.ForeColor.RGB = RGB(mR1, mG1, mB1)
                    .Fill.Visible = Microsoft.Office.Core.MsoTriState.msoTrue
                    .Fill.ForeColor.RGB = RGB(mR1, mG1, mB1)
                End With
            Next


            ' The vdo dimension is two extension lines from the left corners with a line between
            ' them, labelled with the rounded value as upward text.
            With sht.Shapes.AddLine(mXa(1), mYa(1), mXa(11), mYa(11)).Line
                .Weight = 0.1
                .ForeColor.RGB = RGB(mR, mG, mB)
            End With

            With sht.Shapes.AddLine(mXa(3), mYa(3), mXa(12), mYa(12)).Line
                .Weight = 0.1
                .ForeColor.RGB = RGB(mR, mG, mB)
            End With

            With sht.Shapes.AddLine(mXa(11), mYa(11), mXa(12), mYa(12)).Line
                .Weight = 0.1
                .ForeColor.RGB = RGB(mR, mG, mB)
            End With

            With sht.Shapes.AddTextbox(Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationUpward, mXa(11) - 15, mYa(11) - 5, 17, 30)
                ' Int(x + 0.5) rounds half up for positive values, so 175.5 shows as 176.
                .TextFrame.Characters().Text = Str(Int(vdo(i) + 0.5))
                ' Text height in mm becomes a font size in points: 2 mm gives about 5.67 pt.
                .TextEffect.FontSize = Scale(2) / Dtpp
                .Line.Visible = Microsoft.Office.Core.MsoTriState.msoFalse
                .Fill.Visible = Microsoft.Office.Core.MsoTriState.msoFalse
            End With

            With sht.Shapes.AddLine(mXa(2), mYa(2), mXa(13), mYa(13)).Line
                .Weight = 0.1
                .ForeColor.RGB = RGB(mR, mG, mB)
            End With

            ' Line along the vDc bar row from the first bar to the vdd dimension line.
            With sht.Shapes.AddLine(mXa(21), mYa(21), mXa(14), mYa(14)).Line
                .Weight = 0.1
                .ForeColor.RGB = RGB(mR, mG, mB)
            End With

            With sht.Shapes.AddLine(mXa(13), mYa(13), mXa(14), mYa(14)).Line
                .Weight = 0.1
                .ForeColor.RGB = RGB(mR, mG, mB)
            End With


            With sht.Shapes.AddTextbox(Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationUpward, mXa(13) - 5, mYa(13) - 8, 12, 20)
                .TextFrame.Characters().Text = Str(Int(vdd(i) + 0.5))
                .TextEffect.FontSize = Scale(2) / Dtpp
                .Line.Visible = Microsoft.Office.Core.MsoTriState.msoFalse
                .Fill.Visible = Microsoft.Office.Core.MsoTriState.msoFalse
            End With

            With sht.Shapes.AddLine(mXa(13), mYa(13), mXa(15), mYa(15)).Line
                .Weight = 0.1
                .ForeColor.RGB = RGB(mR, mG, mB)
            End With

            With sht.Shapes.AddLine(mXa(41 + mnc), mYa(41 + mnc), mXa(16), mYa(16)).Line
                .Weight = 0.1
                .ForeColor.RGB = RGB(mR, mG, mB)
            End With


            With sht.Shapes.AddLine(mXa(15), mYa(15), mXa(16), mYa(16)).Line
                .Weight = 0.1
                .ForeColor.RGB = RGB(mR, mG, mB)
            End With

            With sht.Shapes.AddTextbox(Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationUpward, mXa(15) - 5, mYa(15) - 8, 12, 30)
                .TextFrame.Characters().Text = Str(Int(vd(i) + 0.5))
                .TextEffect.FontSize = Scale(2) / Dtpp
                .Line.Visible = Microsoft.Office.Core.MsoTriState.msoFalse
                .Fill.Visible = Microsoft.Office.Core.MsoTriState.msoFalse
            End With

            With sht.Shapes.AddLine(mXa(1), mYa(1), mXa(5), mYa(5)).Line
                .Weight = 0.1
                .ForeColor.RGB = RGB(mR, mG, mB)
            End With

            With sht.Shapes.AddLine(mXa(2), mYa(2), mXa(6), mYa(6)).Line
                .Weight = 0.1
                .ForeColor.RGB = RGB(mR, mG, mB)
            End With

            With sht.Shapes.AddLine(mXa(5), mYa(5), mXa(6), mYa(6)).Line
                .Weight = 0.1
                .ForeColor.RGB = RGB(mR, mG, mB)
            End With

            ' Label of the form end + count@pitch + end = 1000 for the vDc bars, centred above the
            ' top face; for example, 50 + 6@150 + 50.
            With sht.Shapes.AddTextbox(Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationHorizontal, (mXa(5) + mXa(6)) / 2 - 40, mYa(5) - 10, 100, 15)
                .TextFrame.Characters().Text = Str(mpi) & " + " & Str(mnc) & "@" & Str(vPc(i)) & " + " & Str(mpi) & " =  1000 "
                .TextEffect.FontSize = Scale(2) / Dtpp
                .Line.Visible = Microsoft.Office.Core.MsoTriState.msoFalse
                .Fill.Visible = Microsoft.Office.Core.MsoTriState.msoFalse
            End With

            With sht.Shapes.AddLine(mXa(3), mYa(3), mXa(7), mYa(7)).Line
                .Weight = 0.1
                .ForeColor.RGB = RGB(mR, mG, mB)
            End With

            With sht.Shapes.AddLine(mXa(4), mYa(4), mXa(8), mYa(8)).Line
                .Weight = 0.1
                .ForeColor.RGB = RGB(mR, mG, mB)
            End With

            With sht.Shapes.AddLine(mXa(7), mYa(7), mXa(8), mYa(8)).Line
                .Weight = 0.1
                .ForeColor.RGB = RGB(mR, mG, mB)
            End With

            ' The same label for the vDt bars, below the bottom face.
            With sht.Shapes.AddTextbox(Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationHorizontal, (mXa(7) + mXa(8)) / 2 - 40, mYa(7) - 10, 100, 15)
                .TextFrame.Characters().Text = Str(mpe) & " + " & Str(mne) & "@" & Str(vPt(i)) & " + " & Str(mpe) & " =  1000 "
                .TextEffect.FontSize = Scale(2) / Dtpp
                .Line.Visible = Microsoft.Office.Core.MsoTriState.msoFalse
                .Fill.Visible = Microsoft.Office.Core.MsoTriState.msoFalse
            End With

        Else
            ' Mirrored layout: the vdo dimension goes on the right, and vdd and vd are measured up
            ' from the bottom face on the left. That puts the vDc bars near the bottom and the vDt
            ' bars near the top.
            mXa(11) = mXa(2) + 11.338586F
            mYa(11) = mYa(2)

            mXa(12) = mXa(11)
            mYa(12) = mYa(4)

            mXa(13) = mXa(3) - 11.338586F
            mYa(13) = mYa(3)

            mXa(14) = mXa(13)
            mYa(14) = mYa(3) - vdd(i) / Scale(1) / Dtpp

            mXa(15) = mXa(3) - 22.677172F
            mYa(15) = mYa(3)

            mXa(16) = mXa(15)
            mYa(16) = mYa(3) - vd(i) / Scale(1) / Dtpp


            mXa(21) = mXa(1) + mpit
            mYa(21) = mYa(14)
            For j = 1 To mnc
                mXa(21 + j) = mXa(21) + j * vPc(i) / Scale(1) / Dtpp
                mYa(21 + j) = mYa(14)
            Next

            mXa(41 + mnc) = mXa(1) + mpet
            mYa(41 + mnc) = mYa(16)
            For j = 1 To mne
                mXa(41 + mnc + j) = mXa(41 + mnc) + j * vPt(i) / Scale(1) / Dtpp
                mYa(41 + mnc + j) = mYa(16)
            Next

            With sht.Shapes.AddShape(Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle,
                                     mXa(1), mYa(1), mWs, mDct)
                .Line.Weight = 0.5
                .Line.ForeColor.RGB = RGB(mR, mG, mB)
                .Fill.Visible = Microsoft.Office.Core.MsoTriState.msoFalse
            End With

            mDc = vDc(i) / Scale(1) / Dtpp
            For j = 1 To (mnc + 1)
                With sht.Shapes.AddShape(Microsoft.Office.Core.MsoAutoShapeType.msoShapeOval,
                                         (mXa(20 + j) - mDc / 2), (mYa(20 + j) - mDc / 2), mDc, mDc)
                    .Line.Weight = 1
                    .Line.ForeColor.RGB = RGB(mRw, mGw, mBw)
                    .Fill.Visible = Microsoft.Office.Core.MsoTriState.msoTrue
                    .Fill.ForeColor.RGB = RGB(mRw, mGw, mBw)

                End With
            Next

            mDc = vDt(i) / Scale(1) / Dtpp
            For j = 1 To (mne + 1)
                With sht.Shapes.AddShape(Microsoft.Office.Core.MsoAutoShapeType.msoShapeOval, (mXa(40 + mnc + j) - mDc / 2), (mYa(40 + mnc + j) - mDc / 2), mDc, mDc)
                    .Line.Weight = 1
                    .Line.ForeColor.RGB = RGB(mR1, mG1, mB1)
                    .Fill.Visible = Microsoft.Office.Core.MsoTriState.msoTrue
                    .Fill.ForeColor.RGB = RGB(mR1, mG1, mB1)
                End With
            Next


            With sht.Shapes.AddLine(mXa(2), mYa(2), mXa(11), mYa(11)).Line
                .Weight = 0.1
                .ForeColor.RGB = RGB(mR, mG, mB)
            End With

            With sht.Shapes.AddLine(mXa(4), mYa(4), mXa(12), mYa(12)).Line
                .Weight = 0.1
                .ForeColor.RGB = RGB(mR, mG, mB)
            End With

            With sht.Shapes.AddLine(mXa(11), mYa(11), mXa(12), mYa(12)).Line
                .Weight = 0.1
                .ForeColor.RGB = RGB(mR, mG, mB)
            End With

            With sht.Shapes.AddTextbox(Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationUpward, mXa(11) - 15, mYa(11) - 5, 17, 30)
                .TextFrame.Characters().Text = Str(Int(vdo(i) + 0.5))
                .TextEffect.FontSize = Scale(2) / Dtpp
                .Line.Visible = Microsoft.Office.Core.MsoTriState.msoFalse
                .Fill.Visible = Microsoft.Office.Core.MsoTriState.msoFalse
            End With

            With sht.Shapes.AddLine(mXa(3), mYa(3), mXa(13), mYa(13)).Line
                .Weight = 0.1
                .ForeColor.RGB = RGB(mR, mG, mB)
            End With

            ' Line along the vDc bar row from the last bar to point 14, left of the strip.
            With sht.Shapes.AddLine(mXa(21 + mnc), mYa(21 + mnc), mXa(14), mYa(14)).Line
                .Weight = 0.1
                .ForeColor.RGB = RGB(mR, mG, mB)
            End With

            With sht.Shapes.AddLine(mXa(13), mYa(13), mXa(14), mYa(14)).Line
                .Weight = 0.1
                .ForeColor.RGB = RGB(mR, mG, mB)
            End With


            With sht.Shapes.AddTextbox(Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationUpward, mXa(14) - 13, mYa(14) - 8, 12, 20)
                .TextFrame.Characters().Text = Str(Int(vdd(i) + 0.5))
                .TextEffect.FontSize = Scale(2) / Dtpp
                .Line.Visible = Microsoft.Office.Core.MsoTriState.msoFalse
                .Fill.Visible = Microsoft.Office.Core.MsoTriState.msoFalse
            End With

            With sht.Shapes.AddLine(mXa(13), mYa(13), mXa(15), mYa(15)).Line
                .Weight = 0.1
                .ForeColor.RGB = RGB(mR, mG, mB)
            End With

            ' Line along the vDt bar row from the last bar to point 16.
            With sht.Shapes.AddLine(mXa(41 + mnc + mne), mYa(41 + mnc + mne), mXa(16), mYa(16)).Line
                .Weight = 0.1
                .ForeColor.RGB = RGB(mR, mG, mB)
            End With

            With sht.Shapes.AddLine(mXa(15), mYa(15), mXa(16), mYa(16)).Line
                .Weight = 0.1
                .ForeColor.RGB = RGB(mR, mG, mB)
            End With

            With sht.Shapes.AddTextbox(Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationUpward, mXa(16) - 13, mYa(16) - 8, 12, 30)
                .TextFrame.Characters().Text = Str(Int(vd(i) + 0.5))
                .TextEffect.FontSize = Scale(2) / Dtpp
                .Line.Visible = Microsoft.Office.Core.MsoTriState.msoFalse
                .Fill.Visible = Microsoft.Office.Core.MsoTriState.msoFalse
            End With

            With sht.Shapes.AddLine(mXa(3), mYa(3), mXa(7), mYa(7)).Line
                .Weight = 0.1
                .ForeColor.RGB = RGB(mR, mG, mB)
            End With

            With sht.Shapes.AddLine(mXa(4), mYa(4), mXa(8), mYa(8)).Line
                .Weight = 0.1
                .ForeColor.RGB = RGB(mR, mG, mB)
            End With

            With sht.Shapes.AddLine(mXa(7), mYa(7), mXa(8), mYa(8)).Line
                .Weight = 0.1
                .ForeColor.RGB = RGB(mR, mG, mB)
            End With


            ' Here the vDc label goes below the bottom face, next to those bars, and the vDt label
            ' above the top face.
            With sht.Shapes.AddTextbox(Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationHorizontal, (mXa(7) + mXa(8)) / 2 - 40, mYa(7) - 10, 100, 15)
                .TextFrame.Characters().Text = Str(mpi) & " + " & Str(mnc) & "@" & Str(vPc(i)) & " + " & Str(mpi) & " =  1000 "
                .TextEffect.FontSize = Scale(2) / Dtpp
                .Line.Visible = Microsoft.Office.Core.MsoTriState.msoFalse
                .Fill.Visible = Microsoft.Office.Core.MsoTriState.msoFalse
            End With

            With sht.Shapes.AddLine(mXa(1), mYa(1), mXa(5), mYa(5)).Line
                .Weight = 0.1
                .ForeColor.RGB = RGB(mR, mG, mB)
            End With

            With sht.Shapes.AddLine(mXa(2), mYa(2), mXa(6), mYa(6)).Line
                .Weight = 0.1
                .ForeColor.RGB = RGB(mR, mG, mB)
            End With

            With sht.Shapes.AddLine(mXa(5), mYa(5), mXa(6), mYa(6)).Line
                .Weight = 0.1
                .ForeColor.RGB = RGB(mR, mG, mB)
            End With


            With sht.Shapes.AddTextbox(Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationHorizontal, (mXa(5) + mXa(6)) / 2 - 40, mYa(5) - 10, 100, 15)
                .TextFrame.Characters().Text = Str(mpe) & " + " & Str(mne) & "@" & Str(vPt(i)) & " + " & Str(mpe) & " =  1000 "
                .TextEffect.FontSize = Scale(2) / Dtpp
                .Line.Visible = Microsoft.Office.Core.MsoTriState.msoFalse
                .Fill.Visible = Microsoft.Office.Core.MsoTriState.msoFalse
            End With

        End If

    End Sub

#End Region

#Region "共通Sub"
    ''' <summary>
    ''' Maps a colour name to RGB components between 0 and 190. An unknown name leaves the three
    ''' outputs as they were, which for Slab_Dwg's fresh locals means 0, 0, 0.
    ''' </summary>
    Private Sub SetColor(ByVal Dcolor As Object,
                         ByRef mR As Object, ByRef mG As Object, ByRef mB As Object)

        If Dcolor = "黒" Then
            mR = 0 : mG = 0 : mB = 0
        ElseIf Dcolor = "赤" Then
            mR = 190 : mG = 0 : mB = 0
        ElseIf Dcolor = "緑" Then
            mR = 0 : mG = 190 : mB = 0
        ElseIf Dcolor = "青" Then
            mR = 0 : mG = 0 : mB = 190
        End If

    End Sub
    ''' <summary>
    ''' Fills in defaults only for values still at 0: scale 23 and text height 2 mm. Typed values
    ''' stay as they are.
    ''' </summary>
    Private Sub AutoScale()
        If Scale(1) = 0 Then
            Scale(1) = 23
        End If
        If Scale(2) = 0 Then
            Scale(2) = 2
        End If
    End Sub

    ''' <summary>
    ''' Sets elements 1 to iE to IVal and leaves element 0 alone. iE must not pass the array's upper
    ''' bound; ClaD1, ClaI2 and ClaD2 follow the same rule.
    ''' </summary>
    Private Sub CLaI1(ByRef IArry() As Integer, ByVal iE As Integer,
                      ByVal IVal As Integer)
        Dim i As Integer

        For i = 1 To iE
            IArry(i) = IVal
        Next
    End Sub
    Private Sub ClaD1(ByRef DArray() As Double, ByVal iE As Integer,
                      ByVal DVal As Double)
        Dim i As Integer

        For i = 1 To iE
            DArray(i) = DVal
        Next
    End Sub

    Private Sub ClaI2(ByRef IArry2(,) As Integer, ByVal iE As Integer,
                      ByVal jE As Integer, ByVal IVal As Integer)
        Dim i, j As Integer

        For i = 1 To iE
            For j = 1 To jE
                IArry2(i, j) = IVal
            Next
        Next
    End Sub
    Private Sub ClaD2(ByRef Darry2(,) As Double, ByVal iE As Integer,
                      ByVal jE As Integer, ByVal DVal As Double)
        Dim i, j As Integer


        For i = 1 To iE
            For j = 1 To jE
                Darry2(i, j) = DVal
            Next
        Next
    End Sub

    ''' <summary>
    ''' Keeps the first four characters, then turns characters 5 and 6 and the last two into
    ''' numbers, joined by hyphens. Leading zeros therefore drop, so "12340708" becomes "1234-7-8";
    ''' non-numeric parts become 0 through Val.
    ''' </summary>
    Private Sub ChengeFomat(ByRef DateIn As String, ByRef DateOut As String)
        Dim n As Integer

        DateOut = Left(DateIn, 4)
        DateOut = DateOut & "-"
        n = Val(Mid(DateIn, 5, 2))
        DateOut = DateOut & Trim(Str(n))
        DateOut = DateOut & "-"
        n = Val(Right(DateIn, 2))
        DateOut = DateOut & Trim(Str(n))

    End Sub
    ''' <summary>
    ''' Encodes MIn as two characters per input character from Mark row No, which must be 0 to 9.
    ''' MIn is first made narrow and upper case, and that text replaces the caller's MIn. Each
    ''' character's position in the alphabet selects the column, so "a" becomes "A", position 11,
    ''' giving Mark(No, 11). Characters outside the alphabet use column 47.
    ''' </summary>
    Private Sub FMont(ByRef MIn As String, ByRef MOut As String, ByVal No As Integer)
        Dim iStrN As Integer
        Dim StringA As String

        Call StringConvertNU(MIn, MOut)
        MIn = MOut : MOut = ""
        For iStrN = 1 To Len(MIn)
            StringA = Mid(MIn, iStrN, 1)
            Dim j As Integer = 0
            For i As Integer = 1 To 47
                If StringA = Mid("0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ&@.-_*!#\/?", i, 1) Then
                    j = i : Exit For
                End If
            Next
            If j = 0 Then
                j = 47
            End If
            MOut = MOut & Mark(No, j)
        Next
    End Sub
    ''' <summary>
    ''' Reverses FMont. It reads MIn two characters at a time, finds the first column of Mark row No
    ''' holding that pair, and emits the alphabet character at that column. A pair found nowhere,
    ''' including a lone last character of odd-length text, gives "?" and raises iErr. If a row
    ''' holds the same pair twice, the earlier column wins.
    ''' </summary>
    Private Sub FRivi(ByRef MIn As String, ByRef MOut As String, ByVal No As Integer)
        Dim i, iStrN As Integer
        Dim StringA As String

        Call StringConvertNU(MIn, MOut)
        MIn = MOut : MOut = ""
        For iStrN = 1 To Len(MIn) Step 2
            StringA = Mid(MIn, iStrN, 2)
            Dim j As Integer = 0
            For i = 1 To 47
                If StringA = Mark(No, i) Then
                    j = i
                    Exit For
                End If
            Next
            If j = 0 Then
                iErr = iErr + 1
                MOut = MOut & "?"
            Else
                MOut = MOut & Mid("0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ&@.-_*!#\/?", j, 1)
            End If

        Next
    End Sub
    ''' <summary>
    ''' Both arguments change: StrIn receives the narrow (half-width) text and StrOut the upper-case
    ''' form of it.
    ''' </summary>
    Private Sub StringConvertNU(ByRef StrIn As String, ByRef StrOut As String)
        StrIn = StrConv(StrIn, VbStrConv.Narrow)
        StrOut = StrConv(StrIn, VbStrConv.Uppercase)
    End Sub
    '---------------------------------------------------------------------------------
    'ランダム生成数値文字列

    Private Sub CreateRam(ByVal NoRnd As Integer, ByRef StrRnd As String, ByVal iL As Integer)
        ' Builds NoRnd characters from NumaAlphb. When iL is nonzero, odd positions draw only 1 or
        ' 2, meaning "0" or "1", while even positions draw any of the 47. When iL is 0, every
        ' position draws any of the 47.
        Dim j, i As Integer

        StrRnd = ""
        For i = 1 To NoRnd
            Randomize()
            If (iL <> 0) And (i Mod 2 = 1) Then
                j = Int((2 * Rnd() + 1))
            Else
                j = Int((47 * Rnd() + 1))
            End If
            StrRnd = StrRnd & NumaAlphb(j)
        Next

    End Sub
    ''' <summary>
    ''' The Sheet2 dump helpers act only while iBug is nonzero. Each block skips a row and writes
    ''' the bracketed message in column A. The array helpers then write a row of indices from column
    ''' C, followed by the values. They leave Sheet2 selected, and Sheet1 code selects Sheet1 again
    ''' before reading.
    ''' </summary>
    Private Sub DumpOutC(ByVal Msg As String)
        Dim sht As Excel.Worksheet

        If iBug = 0 Then
            Exit Sub
        End If
        Globals.Sheet2.Select()
        sht = Globals.ThisWorkbook.Application.ActiveSheet
        iRowDebug = iRowDebug + 2
        sht.Cells(iRowDebug, 1).Value = "［　" & Msg & "　］"
    End Sub

    Private Sub DumpOut1I(ByVal Msg As String, ByRef A() As Integer, ByVal nC As Integer)
        Dim sht As Excel.Worksheet, i As Integer

        If iBug = 0 Then
            Exit Sub
        End If
        Globals.Sheet2.Select()
        sht = Globals.ThisWorkbook.Application.ActiveSheet
        iRowDebug = iRowDebug + 2
        sht.Cells(iRowDebug, 1).Value = "［　" & Msg & "　］"
        iRowDebug = iRowDebug + 1
        For i = 1 To nC
            sht.Cells(iRowDebug, i + 2).Value = i
        Next
        iRowDebug = iRowDebug + 1
        For i = 1 To nC
            sht.Cells(iRowDebug, i + 2).Value = A(i)
        Next
    End Sub

    Private Sub DumpOut1D(ByVal Msg As String, ByRef A() As Double, ByVal nC As Integer)
        Dim sht As Excel.Worksheet, i As Integer

        If iBug = 0 Then
            Exit Sub
        End If
        Globals.Sheet2.Select()
        sht = Globals.ThisWorkbook.Application.ActiveSheet
        iRowDebug = iRowDebug + 2
        sht.Cells(iRowDebug, 1).Value = "［　" & Msg & "　］"
        iRowDebug = iRowDebug + 1
        For i = 1 To nC
            sht.Cells(iRowDebug, i + 2).Value = i
        Next
        iRowDebug = iRowDebug + 1
        For i = 1 To nC
            sht.Cells(iRowDebug, i + 2).Value = A(i)
        Next
    End Sub
    ''' <summary>
    ''' Element (j, i) goes to the row for j, column i + 2, with j in column B.
    ''' </summary>
    Private Sub DumpOut2I(ByVal Msg As String, ByRef A(,) As Integer, ByVal nR As Integer, ByVal nC As Integer)
        Dim sht As Excel.Worksheet, i, j As Integer

        If iBug = 0 Then
            Exit Sub
        End If
        Globals.Sheet2.Select()
        sht = Globals.ThisWorkbook.Application.ActiveSheet
        iRowDebug = iRowDebug + 2
        sht.Cells(iRowDebug, 1).Value = "［　" & Msg & "　］"
        iRowDebug = iRowDebug + 1
        For i = 1 To nC
            sht.Cells(iRowDebug, i + 2).Value = i
        Next
        For j = 1 To nR
            iRowDebug = iRowDebug + 1
            sht.Cells(iRowDebug, 2).Value = j
            For i = 1 To nC
                sht.Cells(iRowDebug, (i + 2)).Value = A(j, i)
            Next
        Next
    End Sub

    Private Sub DumpOut2D(ByVal Msg As String, ByRef A(,) As Double, ByVal nR As Integer, ByVal nC As Integer)
        Dim sht As Excel.Worksheet, i, j As Integer

        If iBug = 0 Then
            Exit Sub
        End If
        Globals.Sheet2.Select()
        sht = Globals.ThisWorkbook.Application.ActiveSheet
        iRowDebug = iRowDebug + 2
        sht.Cells(iRowDebug, 1).Value = "［　" & Msg & "　］"
        iRowDebug = iRowDebug + 1
        For i = 1 To nC
            sht.Cells(iRowDebug, i + 2).Value = i
        Next
        For j = 1 To nR
            iRowDebug = iRowDebug + 1
            sht.Cells(iRowDebug, 2).Value = j
            For i = 1 To nC
                sht.Cells(iRowDebug, (i + 2)).Value = A(j, i)
            Next
        Next
    End Sub

#End Region


#Region "シートのリセット"
    ''' <summary>
    ''' Clears from Sheet1 what a run writes: OutCellErr's NG marks and messages and the red font
    ''' of the marked input cells, the D22 notes, the run date and time, the results, and every
    ''' shape. The inputs stay.
    ''' </summary>
    Private Sub ResetSt()
        Dim i, j As Integer, sht As Excel.Worksheet

        Globals.Sheet1.Select()
        sht = Globals.ThisWorkbook.Application.ActiveSheet
        For i = 1 To 48
            For j = 4 To 13
                ' Marks and messages in F–G of rows 1–12 and L–M of the section rows (L22/L23
                ' also hold the D22 notes) and the results in H28:J48 are cleared. The input
                ' cells (colours E6:E8, scale and text height D12:E12, sections H16:J27) keep
                ' their values and lose the red font.
                If (i <= 12 And (j = 6 Or j = 7)) Or (i >= 16 And i <= 27 And j >= 12) Or (i >= 28 And j >= 8 And j <= 10) Then
                    sht.Cells(i, j).Value = ""
                    sht.Cells(i, j).Font.Color = RGB(0, 0, 0)
                ElseIf (i >= 6 And i <= 8 And j = 5) Or (i = 12 And j <= 5) Or (i >= 16 And j >= 8 And j <= 10) Then
                    sht.Cells(i, j).Font.Color = RGB(0, 0, 0)
                End If
            Next
        Next
        ' The run date and time that Slab_Out writes.
        sht.Cells(2, 11).Value = "" : sht.Cells(2, 12).Value = ""
        ' Shapes are deleted from the last one down, because removing one renumbers those after
        ' it.
        For i = sht.Shapes.Count To 1 Step -1
            sht.Shapes.Item(i).Delete()
        Next
    End Sub
#End Region

#Region "エラー表示用"

    ''' <summary>
    ''' Marks one bad input cell. "NG " and the message go to F and G for rows up to 12, or to L and
    ''' M for later rows. The input cell, the mark and the message all turn dark red. Each call
    ''' raises iErr by one, which is what blocks results and drawings. H to J share the mark
    ''' columns, so a later error in the same row replaces the earlier message.
    ''' </summary>
    Private Sub OutCellErr(ByVal iRow As Integer, ByVal jCol As Integer, ByVal Msg As String)
        Dim sht As Excel.Worksheet

        Globals.Sheet1.Select()
        sht = Globals.ThisWorkbook.Application.ActiveSheet

        If iRow <= 12 Then
            sht.Cells(iRow, 6).Value = "NG "
            sht.Cells(iRow, 7).Value = Msg
            sht.Cells(iRow, jCol).Font.color = RGB(&HC0, 0, 0)
            sht.Cells(iRow, 6).Font.color = RGB(&HC0, 0, 0)
            sht.Cells(iRow, 7).Font.color = RGB(&HC0, 0, 0)
            iErr = iErr + 1
        Else
            sht.Cells(iRow, 12).Value = "NG "
            sht.Cells(iRow, 13).Value = Msg
            sht.Cells(iRow, jCol).Font.color = RGB(&HC0, 0, 0)
            sht.Cells(iRow, 12).Font.color = RGB(&HC0, 0, 0)
            sht.Cells(iRow, 13).Font.color = RGB(&HC0, 0, 0)
            iErr = iErr + 1
        End If
    End Sub
#End Region
End Class
