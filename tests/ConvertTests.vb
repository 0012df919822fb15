Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel

''' <summary>
''' Runs the whole conversion through the main window, comparing the written .xlsx files cell by
''' cell with their .xls sources, and checks the program's refusals.
''' </summary>
Public Class ConvertTests

    ''' <summary>
    ''' The sheet "Data" holds a string, a number, a boolean and a formula, one of each type the
    ''' copy handles; "Notes" has a single cell at row 2, column 1, so a copy must also keep sheet
    ''' names and sparse positions.
    ''' </summary>
    Private Shared Sub WriteXls(file As String, text As String)
        Dim book As New HSSFWorkbook()
        Dim row = book.CreateSheet("Data").CreateRow(0)
        row.CreateCell(0).SetCellValue(text)
        row.CreateCell(1).SetCellValue(42.5)
        row.CreateCell(2).SetCellValue(True)
        row.CreateCell(3).SetCellFormula("B1*2")
        book.CreateSheet("Notes").CreateRow(2).CreateCell(1).SetCellValue("second sheet")
        Using stream = IO.File.Create(file)
            book.Write(stream)
        End Using
    End Sub

    ''' <summary>Each sheet's name, then each cell's address, type and value.</summary>
    Private Shared Function Cells(book As IWorkbook) As String()
        Dim found As New List(Of String)
        For s = 0 To book.NumberOfSheets - 1
            For Each row As IRow In book.GetSheetAt(s)
                For Each cell In row.Cells
                    ' The sheet name is prefixed so that equal addresses on different sheets stay
                    ' distinct, and each cell's type is included so that a value changing type
                    ' fails the comparison.
                    found.Add(book.GetSheetName(s) & "!" & cell.Address.ToString() & " " & cell.CellType.ToString() & " " & cell.ToString())
                Next
            Next
        Next
        Return found.ToArray()
    End Function

    <Fact>
    Sub Convert_saves_each_xls_as_xlsx_and_closes()
        ' Two separate folders are needed, since the program refuses the same folder for input and
        ' output.
        Dim folderIn = ProgramRun.NewFolder()
        Dim folderOut = ProgramRun.NewFolder()
        WriteXls(Path.Combine(folderIn, "one.xls"), "first")
        WriteXls(Path.Combine(folderIn, "two.xls"), "second")
        Dim program As New ProgramRun
        Dim bar = CType(program.Main.Controls("pbar_1"), ProgressBar)
        ' The bar is only changed on the form's thread, never on the worker's.
        Dim formThread = CInt(program.Main.Invoke(Function() Threading.Thread.CurrentThread.ManagedThreadId))
        Dim changedOn As New Concurrent.ConcurrentBag(Of Integer)
        ' Invalidated is raised on whichever thread changes the bar, so each thread id recorded
        ' here can be checked against the form's thread.
        AddHandler bar.Invalidated, Sub() changedOn.Add(Threading.Thread.CurrentThread.ManagedThreadId)

        ' Convert answers the message box titled "Done!" and waits for the program to end, so
        ' everything below sees the finished run.
        Assert.Equal("All files converted! Closing program", program.Convert(folderIn, folderOut, "Done!"))

        Assert.Equal(100, bar.Value)
        Assert.All(changedOn, Sub(thread) Assert.Equal(formThread, thread))
        ' The names are sorted because Directory.GetFiles gives no order.
        Assert.Equal({"one.xlsx", "two.xlsx"}, Directory.GetFiles(folderOut).Select(AddressOf Path.GetFileName).OrderBy(Function(f) f))
        For Each name In {"one", "two"}
            Using xls = IO.File.OpenRead(Path.Combine(folderIn, name & ".xls")), xlsx = IO.File.OpenRead(Path.Combine(folderOut, name & ".xlsx"))
                Assert.Equal(Cells(New HSSFWorkbook(xls)), Cells(New XSSFWorkbook(xlsx)))
            End Using
        Next
    End Sub

    <Fact>
    Sub Convert_checks_show_their_message_and_write_nothing()
        Dim folderOut = ProgramRun.NewFolder()

        ' The folder holds only an .xlsx file, which does not count as an xls file, so the message
        ' names the folder.
        Dim noXls = ProgramRun.NewFolder("c.xlsx")
        Assert.Equal("No xls files found in " & noXls, New ProgramRun().Convert(noXls, folderOut, "Error"))

        Dim folderIn = ProgramRun.NewFolder("a.xls")
        ' Passing Nothing skips choosing an output folder.
        Assert.Equal("Select a valid output folder!", New ProgramRun().Convert(folderIn, Nothing, "Error"))
        Assert.Equal("Please select diferent folders for input and output!", New ProgramRun().Convert(folderIn, folderIn, "Error"))
        ' The refused runs leave the input folder holding only its one file.
        Assert.Equal({Path.Combine(folderIn, "a.xls")}, Directory.GetFiles(folderIn))

        ' broken.xls is an empty text file, so reading it as a workbook fails and the program
        ' reports a critical error.
        Dim notABook = ProgramRun.NewFolder("broken.xls")
        Assert.StartsWith("Critical error: ", New ProgramRun().Convert(notABook, folderOut, "Critical"))

        ' All four checks share this output folder, which stays empty.
        Assert.Empty(Directory.GetFiles(folderOut))
    End Sub

End Class
