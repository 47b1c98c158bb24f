' A stand-in for Excel as the host, doing Excel's part and no more: it opens a workbook whose
' Sheet1 cells come from a text file (one cell a line: an A1 address, a tab, the value), hands it to
' the customization, prints the ribbon, clicks the buttons named on the command line by their
' labels, in order, and prints Sheet1's non-empty cells and its shapes.
'   ExcelHost SHEETFILE [LABEL ...]
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Tools.Ribbon

Module Program
    Function Main(ByVal args() As String) As Integer
        Console.OutputEncoding = New System.Text.UTF8Encoding(False)
        Dim app As New Excel.Application
        Dim sheet1 As New Excel.Worksheet(app), sheet2 As New Excel.Worksheet(app)
        For Each line As String In IO.File.ReadAllLines(args(0))
            Dim parts() As String = line.Split(ControlChars.Tab)
            If parts.Length = 2 Then
                Dim address = Text.RegularExpressions.Regex.Match(parts(0), "^([A-Z])([0-9]+)$")
                sheet1.Cells(CInt(address.Groups(2).Value), Asc(address.Groups(1).Value) - 64).Value = parts(1)
            End If
        Next
        Dim workbook As New ExcelTemplate1.ThisWorkbook(app, New Microsoft.Office.Tools.Excel.Factory, sheet1, sheet2)

        Dim buttons As New Dictionary(Of String, RibbonButton)
        For Each tab As RibbonTab In workbook.Ribbon.Tabs
            Console.WriteLine("tab " & tab.Label)
            For Each group As RibbonGroup In tab.Groups
                Console.WriteLine("  group " & group.Label)
                For Each button As RibbonButton In group.Items
                    Console.WriteLine("    button " & button.Label)
                    buttons(button.Label) = button
                Next
            Next
        Next
        For Each label As String In args.Skip(1)
            If Not buttons.ContainsKey(label) Then
                Console.Error.WriteLine("no button " & label)
                Return 2
            End If
            Console.WriteLine("click " & label)
            buttons(label).PerformClick()
        Next

        Console.WriteLine("Sheet1")
        For row As Integer = 1 To 99
            For column As Integer = 1 To 26
                Dim cell As Excel.Range = sheet1.Cells(row, column)
                If CStr(cell.Value) <> "" Then
                    Console.WriteLine("  " & Chr(64 + column) & row & ControlChars.Tab & CStr(cell.Value) &
                                      If(cell.Font.Color <> 0, ControlChars.Tab & "font " & Color(cell.Font.Color), ""))
                End If
            Next
        Next
        For i As Integer = 1 To sheet1.Shapes.Count
            With sheet1.Shapes.Item(i)
                Console.WriteLine("  " & .Type.ToString() & If(.Type = Microsoft.Office.Core.MsoShapeType.msoAutoShape, " " & .AutoShapeType.ToString(), "") &
                                  " at " & Format(.Left, "0.0") & "," & Format(.Top, "0.0") & " size " & Format(.Width, "0.0") & "," & Format(.Height, "0.0") &
                                  " line " & .Line.Visible.ToString() & " " & .Line.Weight & " " & Color(.Line.ForeColor.RGB) &
                                  " fill " & .Fill.Visible.ToString() & " " & Color(.Fill.ForeColor.RGB) &
                                  If(.Type = Microsoft.Office.Core.MsoShapeType.msoTextBox,
                                     " " & .TextFrame.Orientation.ToString() & " """ & .TextFrame.Characters().Text & """ " & Format(.TextEffect.FontSize, "0.00") & "pt", ""))
            End With
        Next
        Return 0
    End Function

    Private Function Color(ByVal rgb As Integer) As String
        Return "rgb(" & (rgb And 255) & "," & ((rgb >> 8) And 255) & "," & ((rgb >> 16) And 255) & ")"
    End Function
End Module
