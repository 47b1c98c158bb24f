''' <summary>
''' The workbook's customization. The host creates it with its Application, its Factory and the
''' workbook's two sheets when it opens the workbook, and then shows Ribbon.
''' </summary>
Public Class ThisWorkbook
    Public ReadOnly Property Application As Excel.Application
    Public ReadOnly Property Ribbon As Ribbon1

    Public Sub New(ByVal application As Excel.Application, ByVal factory As Microsoft.Office.Tools.Excel.Factory,
                   ByVal sheet1 As Excel.Worksheet, ByVal sheet2 As Excel.Worksheet)
        Me.Application = application
        Globals.ThisWorkbook = Me
        Globals.Factory = factory
        Globals.Sheet1 = sheet1
        Globals.Sheet2 = sheet2
        Ribbon = New Ribbon1()
    End Sub
End Class
