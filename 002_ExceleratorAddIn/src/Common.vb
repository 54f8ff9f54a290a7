Imports Excel = Microsoft.Office.Interop.Excel

Public Module Common
    ''' <summary>
    ''' True while Excel is editing a cell (it is then not Ready).
    ''' </summary>
    Public Function IsEditMode() As Boolean
        Return Not Globals.ThisAddIn.Application.Ready
    End Function

    ''' <summary>
    ''' A sheet name not used in the active workbook: baseName, else baseName1, baseName2 and so on
    ''' from n.
    ''' </summary>
    Public Function GetUniqueSheetName(win As Excel.Window, baseName As String, n As Integer) As String
        Dim name As String = If(n = 0, baseName, baseName & n.ToString())
        For Each sheet As Excel.Worksheet In win.Application.ActiveWorkbook.Worksheets
            If String.Equals(sheet.Name, name, StringComparison.OrdinalIgnoreCase) Then Return GetUniqueSheetName(win, baseName, n + 1)
        Next
        Return name
    End Function
End Module
