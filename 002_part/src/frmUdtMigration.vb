' Queues Excel sheets, each paired with a user table picked from a combo box, and copies their
' rows into those tables through the SAPbobsCOM DI API. Picking a file fills its path and the
' sheet list, and AddItem queues one file, sheet and table entry in ListV. DoMigrate walks the
' queue and builds an importUdtVO per entry in the shared oData field. For each entry it loads the
' sheet's data, shows it, then adds every row, and the display form records each row's outcome.
Imports System.ComponentModel
Imports System.Data.OleDb
Imports SAPbobsCOM


Public Class frmUdtMigration

    ''' <summary>
    ''' Holds only the queue entry currently being migrated, since DoMigrate replaces it for every
    ''' list item.
    ''' </summary>
    Dim oData As importUdtVO

    Private Sub frmUdtMigration_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Filling the table combo on load lets a table be chosen before anything is queued.
        LoadUDTs()
    End Sub

    Private Sub LoadUDTs()
        Try
            Dim loader As New dataLoaders
            Dim dt As DataTable = loader.LoadUdts()

            cmbUdt.DataSource = dt
            ' Only TableName is displayed, but AddItem stores the selected row's first column as
            ' the table name.
            cmbUdt.DisplayMember = "TableName"

        Catch ex As Exception
            LogAndShowError("LoadUDTs", ex)
        End Try
    End Sub

    Private Sub btnFindFile_Click(sender As Object, e As EventArgs) Handles btnFindFile.Click
        Try
            ' The prompt appears only when the queue already has entries, and answering No leaves
            ' both the list and the file untouched.
            If ListV.Items.Count > 0 AndAlso MsgBox("List will be cleared. Continue?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Open file") = MsgBoxResult.No Then
                Exit Sub
            End If

            ListV.Items.Clear()
            ' The dialog's result is ignored here, because a chosen file is handled in the FileOk
            ' handler.
            OpenExcelFiles.ShowDialog()

        Catch ex As Exception
            LogAndShowError("btnFindFile_Click", ex)
        End Try
    End Sub

    Private Sub OpenExcelFiles_FileOk(sender As Object, e As CancelEventArgs) Handles OpenExcelFiles.FileOk
        Try
            ' Later steps take the workbook path from txtFile, not from the dialog.
            txtFile.Text = OpenExcelFiles.FileName

            LoadSheets()
        Catch ex As Exception
            LogAndShowError("OpenExcelFiles_FileOk", ex)
        End Try
    End Sub

    Private Sub LoadSheets()
        LoadExcelSheets(txtFile.Text, cmbSheetName)
    End Sub

    Private Sub btnAddData_Click(sender As Object, e As EventArgs) Handles btnAddData.Click
        AddItem()
    End Sub

    Private Sub AddItem()
        Try
            Dim lvItem As New ListViewItem

            lvItem.Text = txtFile.Text
            ' Column order here (file, sheet, table) must match the ColFromSheet and ColToTable
            ' indexes DoMigrate reads. Nothing checks for duplicates, so a sheet queued twice is
            ' migrated twice.
            lvItem.SubItems.Add(cmbSheetName.SelectedItem(2).ToString)
            lvItem.SubItems.Add(cmbUdt.SelectedItem(0))

            ListV.Items.Add(lvItem)
        Catch ex As Exception
            LogAndShowError("AddItem", ex)
        End Try
    End Sub

    Private Sub btnProcess_Click(sender As Object, e As EventArgs) Handles btnProcess.Click
        DoMigrate()
    End Sub

    ''' <summary>
    ''' Each queued sheet is shown in its own window and added to its table; a sheet that can't be
    ''' read is skipped.
    ''' </summary>
    Private Sub DoMigrate()
        Try
            For Each oItem As ListViewItem In ListV.Items
                oData = New importUdtVO
                oData.FileName = oItem.Text
                ' Sub-items are located through column header indexes, not fixed positions.
                oData.SheetName = oItem.SubItems(ColFromSheet.Index).Text
                oData.TableName = oItem.SubItems(ColToTable.Index).Text

                If LoadSheetData(oData) Then
                    ShowSheetData(oData)
                    ' Runs after ShowSheetData, because each row's status is reported through
                    ' pData.frmDisplay.
                    ProcessUdtMigration(oData)
                End If
            Next
        Catch ex As Exception
            LogAndShowError("DoMigrate", ex)
        End Try
    End Sub


    Private Sub ProcessUdtMigration(pData As importUdtVO)
        Dim oUserTable As SAPbobsCOM.UserTable = Nothing
        Dim iRow As Integer
        Dim iCol As Integer

        Try
            ' A fresh user table object is filled and added for every row, so an empty cell does not
            ' keep the previous row's value.
            For iRow = 0 To pData.Data.Rows.Count - 1
                oUserTable = oCompany.UserTables.Item(pData.TableName)
                ''Add fields
                For iCol = 0 To pData.Data.Columns.Count - 1
                    ' Columns whose header starts with "#" are not written. For example, "#Notes"
                    ' is skipped and "U_Price" goes to the user field U_Price.
                    If pData.Data.Columns(iCol).ColumnName.Substring(0, 1) <> "#" Then
                        'System field or ignore
                        'Add field
                        If Not IsDBNull(pData.Data.Rows(iRow).Item(iCol)) Then
                            ' CODE and NAME match in any letter case. Every other header must be
                            ' the exact user field name.
                            Select Case pData.Data.Columns(iCol).ColumnName.ToUpper
                                Case "CODE"
                                    oUserTable.Code = pData.Data.Rows(iRow).Item(iCol)
                                Case "NAME"
                                    oUserTable.Name = pData.Data.Rows(iRow).Item(iCol)
                                Case Else
                                    oUserTable.UserFields.Fields.Item(pData.Data.Columns(iCol).ColumnName).Value = pData.Data.Rows(iRow).Item(iCol)

                            End Select
                        Else
                            'Handle null values
                            LogData("Null value detected in excel. Col: " & pData.Data.Columns(iCol).ColumnName & "Row: " & iRow)
                        End If
                    End If
                Next

                ' A nonzero result from Add means failure, so this branch reports the error code
                ' and description for the row.
                If oUserTable.Add Then
                    'errors
                    Dim msg As String = "Error adding to UDT " & pData.TableName & ". Error: " & oCompany.GetLastErrorCode & "-" & oCompany.GetLastErrorDescription
                    LogData(msg)
                    StatusBar_SetMessage(msg, MsgType.MsgError, 5000)

                    ' iRow is the row index in the sheet's table that the display form was given.
                    pData.frmDisplay.SetRowStatus(iRow, frmDisplayExcelData.RowStatus.Failed, oCompany.GetLastErrorCode & "-" & oCompany.GetLastErrorDescription)
                Else
                    pData.frmDisplay.SetRowStatus(iRow, frmDisplayExcelData.RowStatus.Success, "Ok")

                End If
            Next

        Catch ex As Exception
            ' An exception stops the remaining rows, and iRow in the message shows where migration
            ' stopped.
            LogAndShowError("Error. " & ex.Message & ". Row " & iRow, ex)

        Finally
            ' Releases the COM object held in oUserTable when the loop ends or fails.
            Util_ReleaseObject(oUserTable)

        End Try
    End Sub


    Private Sub ListV_KeyDown(sender As Object, e As KeyEventArgs) Handles ListV.KeyDown
        ' Only the first selected entry is removed, even when several are selected.
        If e.KeyCode = Keys.Delete Then
            If ListV.SelectedItems.Count > 0 Then
                ListV.Items.Remove(ListV.SelectedItems(0))
            End If
        End If
    End Sub
End Class
