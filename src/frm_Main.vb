' Converts every .xls workbook in a chosen input folder into an .xlsx file in a chosen output
' folder, using one Excel instance. The two folder buttons store their paths in shared fields, and
' the input button also lists the matching files. The convert button starts the background worker
' and disables the form. DoWork counts the files, checks the folders, then opens and re-saves each
' workbook while reporting a percentage to the progress bar. When the worker ends, the completion
' handler re-enables the form, shows any error and closes the form.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.ComponentModel

Public Class frm_Main

    ''' <summary>
    ''' A single Excel instance is created with the form and reused for every file the worker
    ''' converts.
    ''' </summary>
    Dim xlApp As New Microsoft.Office.Interop.Excel.Application
    ''' <summary>
    ''' Holds the workbook currently being converted; each one is closed before the next is opened.
    ''' </summary>
    Dim xlWorkBook As Workbook
    Dim folderIn As String
    Dim folderOut As String

    Private Sub bt_In_Click(sender As Object, e As EventArgs) Handles bt_In.Click

        lb_files.Items.Clear()

        Dim foldb As New FolderBrowserDialog

        foldb.ShowDialog()

        folderIn = foldb.SelectedPath

        tb_folderIn.Text = folderIn

        Dim counter As Integer = 0

        ' The dialog's result is not checked, so this empty test is what stops a scan when no
        ' folder was chosen.
        If folderIn <> "" Then
            For Each foundFile As String In My.Computer.FileSystem.GetFiles(folderIn)

                ' EndsWith ignores case, so ".XLS" files are matched too. ".xlsx" files are not.
                If foundFile.EndsWith(".xls", StringComparison.OrdinalIgnoreCase) Then
                    lb_files.Items.Add(foundFile)
                    counter += 1
                End If

            Next

            ' The count is inserted at index 0 after the loop, so it heads the list; for example,
            ' three matches give "3 Files Found!" above the three paths.
            lb_files.Items.Insert(0, counter.ToString + " Files Found!")
        End If


    End Sub

    Private Sub bt_Out_Click(sender As Object, e As EventArgs) Handles bt_Out.Click
        Dim foldb As New FolderBrowserDialog

        foldb.ShowDialog()

        folderOut = foldb.SelectedPath

        tb_folderOut.Text = folderOut
    End Sub

    Private Sub bt_Convert_Click(sender As Object, e As EventArgs) Handles bt_Convert.Click

        lbl_warn.Text = "Application will block it self while converting! Please wait!"

        ' DoWork runs on a worker thread and reads folderIn and folderOut, which the folder
        ' buttons set beforehand.
        bworkwer.RunWorkerAsync()

        ' The form stays disabled until RunWorkerCompleted re-enables it.
        Me.Enabled = False

    End Sub

    Private Sub bworkwer_DoWork(sender As Object, e As DoWorkEventArgs) Handles bworkwer.DoWork

        bworkwer.ReportProgress(0)
        ' The first pass only counts matches, so the second pass can turn its position into a
        ' percentage.
        Dim xlsFiles As Integer = 0

        If folderIn <> "" Then
            For Each foundFile As String In My.Computer.FileSystem.GetFiles(folderIn)

                If foundFile.EndsWith(".xls", StringComparison.OrdinalIgnoreCase) Then

                    xlsFiles += 1

                End If

            Next
        End If


        Try

            If xlsFiles <> 0 Then

                If folderIn <> "" Then
                    If folderOut <> "" Then

                        If folderIn <> folderOut Then


                            Dim iFile As Integer = 0
                            Dim i As Integer

                            For Each foundFile As String In My.Computer.FileSystem.GetFiles(folderIn)

                                If foundFile.EndsWith(".xls", StringComparison.OrdinalIgnoreCase) Then
                                    iFile += 1

                                    ' The Double result is converted to Integer; for example, file
                                    ' 1 of 3 gives 33.333, reported as 33, and the last file
                                    ' always reports 100.
                                    bworkwer.ReportProgress((iFile / xlsFiles) * 100)

                                    ' i points just past the last path separator, so Substring(i) & "x"
                                    ' turns "a.xls" into "a.xlsx".
                                    i = foundFile.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1

                                    xlWorkBook = xlApp.Workbooks.Open(foundFile)
                                    ' The file is written under the output folder with "x"
                                    ' appended to its name, in the xlOpenXMLWorkbook (.xlsx)
                                    ' format.
                                    xlWorkBook.SaveAs(folderOut + IO.Path.DirectorySeparatorChar + foundFile.Substring(i) + "x", XlFileFormat.xlOpenXMLWorkbook)
                                    xlWorkBook.Close()

                                End If

                            Next

                            ' Closes any workbooks still open in the shared Excel instance once
                            ' every file has been saved.
                            xlApp.Workbooks.Close()

                            MsgBox("All files converted! Closing program", MsgBoxStyle.Information, "Done!")

                        Else
                            MsgBox("Please select diferent folders for input and output!", MsgBoxStyle.Exclamation, "Error")

                        End If

                    Else
                        MsgBox("Select a valid output folder!", MsgBoxStyle.Exclamation, "Error")

                    End If

                Else
                    MsgBox("Select a valid input folder!", MsgBoxStyle.Exclamation, "Error")

                End If

            Else
                MsgBox("No xls files found in " + folderIn, MsgBoxStyle.Information, "Error")

            End If

        Catch ex As Exception

            ' Any failure while opening or saving ends the whole loop here, so later files are not
            ' converted.
            MsgBox("Critical error: Make sure you have writing rights on the output folder." + vbCrLf +
                   "If you don't think that's the problem please email me!" + vbCrLf + ex.Message, MsgBoxStyle.Critical, "Critical")

        End Try


    End Sub

    Private Sub bworkwer_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles bworkwer.ProgressChanged
        ' ProgressChanged runs on the UI thread, which is why the progress bar can be set here.
        pbar_1.Value = e.ProgressPercentage
    End Sub

    Private Sub bworkwer_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles bworkwer.RunWorkerCompleted

        Me.Enabled = True

        If e.Cancelled Then
            MsgBox("Critical error! Please email me the following message:" + vbCrLf + e.Error.Message,
                   MsgBoxStyle.Critical, "Critical error!")

        ElseIf e.Error IsNot Nothing Then
            MsgBox("Critical error! Please email me the following message:" + vbCrLf + e.Error.Message,
                   MsgBoxStyle.Critical, "Critical error!")

        Else


        End If

        lbl_warn.Text = "Done!"
        ' The form closes after every run, whether the worker converted files or only showed a
        ' folder message.
        Me.Close()

    End Sub

    Private Sub bt_Close_Click(sender As Object, e As EventArgs) Handles bt_Close.Click
        Me.Close()
    End Sub

    Private Sub bt_readMe_Click(sender As Object, e As EventArgs) Handles bt_readMe.Click
        frm_readMe.Show()
    End Sub

    Private Sub frm_Main_Load(sender As Object, e As EventArgs) Handles Me.Load

    End Sub

End Class
