''' <summary>
''' The workbook's customization as Ribbon1 reaches it. ThisWorkbook sets it when the workbook opens.
''' </summary>
Friend NotInheritable Class Globals
    Friend Shared Property Factory As Microsoft.Office.Tools.Excel.Factory
    Friend Shared Property ThisWorkbook As ThisWorkbook
    Friend Shared Property Sheet1 As Excel.Worksheet
    Friend Shared Property Sheet2 As Excel.Worksheet
End Class
