' Stand-in for Microsoft Excel's interop types: Excel is a host program that can't run here, and
' there is no COM. It holds just the members frm_Main calls, and hands the real work to NPOI:
' Open reads the .xls, SaveAs writes an .xlsx with each sheet under its name and each cell's
' text, number, boolean or formula.
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel

Public Enum XlFileFormat
    xlOpenXMLWorkbook = 51
End Enum

Public Class Application
    Public ReadOnly Property Workbooks As New Workbooks
End Class

Public Class Workbooks
    Private ReadOnly opened As New List(Of Workbook)

    Public Function Open(Filename As String) As Workbook
        Using stream = File.OpenRead(Filename)
            opened.Add(New Workbook(New HSSFWorkbook(stream)))
        End Using
        Return opened(opened.Count - 1)
    End Function

    Public Sub Close()
        For Each book In opened
            book.Close()
        Next
        opened.Clear()
    End Sub
End Class

Public Class Workbook
    Private ReadOnly source As IWorkbook

    Friend Sub New(source As IWorkbook)
        Me.source = source
    End Sub

    Public Sub SaveAs(Filename As String, FileFormat As XlFileFormat)
        Dim target As New XSSFWorkbook()
        For s = 0 To source.NumberOfSheets - 1
            Dim sheet = source.GetSheetAt(s)
            Dim copy = target.CreateSheet(sheet.SheetName)
            For Each row As IRow In sheet
                Dim newRow = copy.CreateRow(row.RowNum)
                For Each cell In row.Cells
                    Dim newCell = newRow.CreateCell(cell.ColumnIndex)
                    Select Case cell.CellType
                        Case CellType.String : newCell.SetCellValue(cell.StringCellValue)
                        Case CellType.Numeric : newCell.SetCellValue(cell.NumericCellValue)
                        Case CellType.Boolean : newCell.SetCellValue(cell.BooleanCellValue)
                        Case CellType.Formula : newCell.SetCellFormula(cell.CellFormula)
                    End Select
                Next
            Next
        Next
        Using stream = File.Create(Filename)
            target.Write(stream)
        End Using
    End Sub

    Public Sub Close()
        source.Close()
    End Sub
End Class
