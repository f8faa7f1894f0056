' Builds a queue of Excel sheets to import into one UDO, then creates one UDO record per
' main-sheet row through the SAPbobsCOM GeneralService. The user picks a file and sheet, a UDO,
' and either no child table or one of that UDO's child tables; each choice becomes a ListView row.
' When processing starts, the main row and the child rows are loaded into importUdoVO and
' udoChildVo objects and shown. Each main row's columns become header properties, and child rows
' whose Code matches become lines of the named child collection. The outcome of each add is
' reported back to the display form row by row.
Imports System.ComponentModel

Public Class frmUdoMigration

    ''' <summary>
    ''' Holds the migration built by the last DoMigrate run; each run replaces it with a new object.
    ''' </summary>
    Private oData As importUdoVO


    Private Sub frmUdoMigration_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LoadData()
    End Sub

    Private Sub LoadData()
        Try
            Dim oDataLoader As New dataLoaders
            Dim oDataSource As DataTable

            ' Binding the list selects its first entry, which raises cmbUdo_SelectedIndexChanged
            ' and loads that UDO's child tables.
            oDataSource = oDataLoader.LoadUdos
            cmbUdo.DataSource = oDataSource
            cmbUdo.DisplayMember = "Code"
        Catch ex As Exception
            LogAndShowError("LoadData", ex)
        End Try
    End Sub

    Private Sub btnFindFile_Click(sender As Object, e As EventArgs) Handles btnFindFile.Click
        Try
            ' The queue is cleared before the dialog opens, so cancelling the dialog still leaves
            ' the queue empty.
            If ListV.Items.Count > 0 Then
                If MsgBox("List will be cleared. Continue?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Open file") = MsgBoxResult.No Then Exit Sub
            End If

            ListV.Items.Clear()
            OpenExcelFiles.ShowDialog()

        Catch ex As Exception
            LogAndShowError("btnFindFile_Click", ex)
        End Try
    End Sub

    Private Sub OpenExcelFiles_FileOk(sender As Object, e As CancelEventArgs) Handles OpenExcelFiles.FileOk
        Try
            ' FileOk is raised only when the user accepts a file, so txtFile and the sheet list
            ' change only then.
            txtFile.Text = OpenExcelFiles.FileName
            LoadSheets()
        Catch ex As Exception
            LogAndShowError("OpenExcelFiles_FileOk", ex)
        End Try
    End Sub


    Private Sub LoadSheets()
        ' cmbSheetName is refilled from the chosen workbook; AddItem later reads the third column
        ' of its selected item as the sheet name.
        LoadExcelSheets(txtFile.Text, cmbSheetName)
    End Sub

    Private Sub btnAddData_Click(sender As Object, e As EventArgs) Handles btnAddData.Click
        If CheckBeforeAdd() = True Then
            AddItem()
        End If
    End Sub

    Private Function CheckBeforeAdd() As Boolean
        Dim i As Integer

        Try

            ' A child-table row needs a row already queued, and a main row is refused once any
            ' queued row is flagged "False", so the queue holds at most one main row. With no
            ' child table selected, the indexing fails and the catch refuses the add.
            If CStr(cmbChildTable.SelectedItem(0)) <> "--None--" Then
                If ListV.Items.Count = 0 Then
                    StatusBar_SetMessage("First item cannot be an UDO child table", MsgType.MsgError, 5000)
                    Return False
                End If
            Else
                For i = 0 To ListV.Items.Count - 1
                    If ListV.Items.Item(i).SubItems(ColIsChildTable.Index).Text = "False" Then
                        StatusBar_SetMessage("Only one UDO main table can be migrated in a process.", MsgType.MsgError, 5000)
                        Return False
                    End If
                Next
            End If
            Return True

        Catch ex As Exception
            LogAndShowError("CheckBeforeAdd", ex)
            Return False
        End Try
    End Function

    Private Sub AddItem()
        Dim oItem As ListViewItem

        Try
            oItem = New ListViewItem
            oItem.Text = txtFile.Text
            ' Sub-items are added in the order that the Col* column indexes read them back: sheet,
            ' UDO code, child flag as the text "True" or "False", then the child table name, which
            ' is "--None--" for a main row.
            oItem.SubItems.Add(cmbSheetName.SelectedItem(2).ToString)
            oItem.SubItems.Add(cmbUdo.SelectedItem(0))

            If CStr(cmbChildTable.SelectedItem(0)) = "--None--" Then
                oItem.SubItems.Add("False")
            Else
                oItem.SubItems.Add("True")
            End If

            oItem.SubItems.Add(cmbChildTable.SelectedItem(0))
            ListV.Items.Add(oItem)

        Catch ex As Exception
            LogAndShowError("btnAddData_Click", ex)
        End Try
    End Sub

    Private Sub btnProcess_Click(sender As Object, e As EventArgs) Handles btnProcess.Click
        DoMigrate()
    End Sub

    ''' <summary>
    ''' The queued row that is not a child table is the main sheet; the others become its Childs.
    ''' Nothing is migrated when a sheet can't be read.
    ''' </summary>
    Private Sub DoMigrate()
        Dim oChilds As New List(Of udoChildVo)

        Try
            oData = New importUdoVO
            ' If more than one row were flagged "False", later rows would overwrite the UDO code,
            ' file and sheet; CheckBeforeAdd prevents that.
            For Each oItem As ListViewItem In ListV.Items
                If oItem.SubItems(ColIsChildTable.Index).Text = "False" Then
                    oData.UDOCode = oItem.SubItems(ColToUDO.Index).Text
                    oData.FileName = oItem.Text
                    oData.SheetName = oItem.SubItems(ColFromSheet.Index).Text
                    If Not LoadSheetData(oData) Then Exit Sub
                Else
                    Dim oChild As New udoChildVo
                    oChild.ChildTable = oItem.SubItems(ColChildTableName.Index).Text
                    oChild.FileName = oItem.Text
                    oChild.SheetName = oItem.SubItems(ColFromSheet.Index).Text
                    If Not LoadSheetData(oChild) Then Exit Sub
                    oChilds.Add(oChild)
                End If
            Next
            ' An empty queue has no main sheet to migrate.
            If oData.Data Is Nothing Then Exit Sub

            oData.Childs = oChilds.ToArray()
            ' ShowSheetData is called before ProcessUdoMigration, which reports each row's outcome
            ' through pData.frmDisplay.
            ShowSheetData(oData)
            ProcessUdoMigration(oData)
        Catch ex As Exception
            LogAndShowError("DoMigrate", ex)
        End Try
    End Sub

    Private Sub ProcessUdoMigration(ByVal pData As importUdoVO)
        Dim i, j As Integer
        Dim oValue As Object

        Try

            'Create service for the object we want to handle.
            oCmpSrv = oCompany.GetCompanyService

            'Get GeneralService (oCmpSrv is the CompanyService)
            Dim oGeneralService As SAPbobsCOM.GeneralService
            Dim oGeneralData As SAPbobsCOM.GeneralData


            For i = 0 To pData.Data.Rows.Count - 1
                ' A fresh GeneralService and an empty GeneralData are taken for each sheet row, so
                ' each row becomes one new record.
                oGeneralService = oCmpSrv.GetGeneralService(pData.UDOCode)
                oGeneralData = oGeneralService.GetDataInterface(SAPbobsCOM.GeneralServiceDataInterfaces.gsGeneralData)

                For j = 0 To pData.Data.Columns.Count - 1
                    If pData.Data.Columns(j).ColumnName.Substring(0, 1) <> "#" Then
                        ' The property is read only to learn its .NET type, which picks the
                        ' conversion. It is read even for empty cells, so each column not starting
                        ' with "#" must name a UDO property, or the outer catch ends the run at
                        ' that row. Example: a cell "12" for an Int32 property is set as CInt 12,
                        ' and a Double property gets the cell value unchanged.
                        oValue = oGeneralData.GetProperty(pData.Data.Columns(j).ColumnName)
                        If IsDBNull(pData.Data.Rows(i).Item(j)) <> True Then
                            Select Case oValue.GetType.ToString
                                Case "System.Int32"
                                    oGeneralData.SetProperty(pData.Data.Columns(j).ColumnName, CInt(pData.Data.Rows(i).Item(j)))
                                Case "System.String"
                                    oGeneralData.SetProperty(pData.Data.Columns(j).ColumnName, CStr(pData.Data.Rows(i).Item(j)))
                                Case Else
                                    oGeneralData.SetProperty(pData.Data.Columns(j).ColumnName, pData.Data.Rows(i).Item(j))
                            End Select
                        End If
                    End If
                Next


                If pData.Childs IsNot Nothing Then
                    For j = 0 To UBound(pData.Childs)
                        ' Child sheets are matched on this row's Code column, so the main sheet
                        ' must have a column named Code.
                        ProcessUDO_Child(oGeneralService, oGeneralData, pData.Childs(j), pData.Data.Rows(i).Item("Code"))
                    Next
                End If

                'Add the new row, including children, to the database
                Try
                    ' Only the Add is guarded per row: a rejected record is marked Failed with the
                    ' API message, and the loop goes on to the next row.
                    oGeneralService.Add(oGeneralData)
                    pData.frmDisplay.SetRowStatus(i, frmDisplayExcelData.RowStatus.Success, "Ok")
                Catch ex As Exception
                    pData.frmDisplay.SetRowStatus(i, frmDisplayExcelData.RowStatus.Failed, ex.Message)
                End Try

            Next i

        Catch ex As Exception
            ' Errors outside the Add, such as a missing property, end the loop; i names the row
            ' that was being built.
            LogAndShowError("Error. " & ex.Message & ". Row " & i, ex)
        End Try
    End Sub

    Private Sub ProcessUDO_Child(ByRef pGeneralService As SAPbobsCOM.GeneralService, ByRef pGeneralData As SAPbobsCOM.GeneralData, ByRef pData As udoChildVo, pCode As String)
        Dim i, j As Integer
        Dim oValue As Object
        Dim oChildColl As SAPbobsCOM.GeneralDataCollection
        Dim oChildRow As SAPbobsCOM.GeneralData

        Try
            ' Every child-sheet row is scanned for each main row, and each row whose Code equals
            ' pCode becomes a new line. Example: child rows with Codes A, A and B give main row A
            ' two lines and row B one.
            oChildColl = pGeneralData.Child(pData.ChildTable)
            For i = 0 To pData.Data.Rows.Count - 1
                If pCode = pData.Data.Rows(i).Item("Code") Then
                    oChildRow = oChildColl.Add()

                    For j = 0 To pData.Data.Columns.Count - 1
                        ' Unlike the header loop, this loop skips empty cells before calling
                        ' GetProperty; Code is left out because it only links the line to its
                        ' parent.
                        If IsDBNull(pData.Data.Rows(i).Item(j)) = False _
                            AndAlso pData.Data.Columns(j).ColumnName.Substring(0, 1) <> "#" _
                            AndAlso pData.Data.Columns(j).ColumnName <> "Code" Then
                            oValue = oChildRow.GetProperty(pData.Data.Columns(j).ColumnName)
                            Select Case oValue.GetType.ToString
                                Case "System.Int32"
                                    oChildRow.SetProperty(pData.Data.Columns(j).ColumnName, CInt(pData.Data.Rows(i).Item(j)))
                                Case "System.String"
                                    oChildRow.SetProperty(pData.Data.Columns(j).ColumnName, CStr(pData.Data.Rows(i).Item(j)))
                                Case Else
                                    oChildRow.SetProperty(pData.Data.Columns(j).ColumnName, pData.Data.Rows(i).Item(j))
                            End Select
                        End If
                    Next j

                End If
            Next i
        Catch ex As Exception
            ' The error is logged and not rethrown, so the caller still adds the parent record
            ' with any lines set before the failure.
            LogAndShowError("ProcessUdoMigration. Error. " & ex.Message & ". Row " & i, ex)
        End Try

    End Sub

    Private Sub ListV_KeyDown(sender As Object, e As KeyEventArgs) Handles ListV.KeyDown

        If e.KeyCode = Keys.Delete Then
            If ListV.SelectedItems.Count > 0 Then
                ' Only the first selected row is removed, and the queue rules in CheckBeforeAdd
                ' are not checked again.
                ListV.Items.Remove(ListV.SelectedItems(0))
            End If
        End If

    End Sub

    Private Sub cmbUdo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbUdo.SelectedIndexChanged
        Try
            ' Rebinding or clearing the list can leave no selection, and then there is no UDO code
            ' to look up.
            If cmbUdo.SelectedIndex < 0 Then Exit Sub

            Dim oDataLoader As New dataLoaders
            Dim oDataSource As DataTable

            oDataSource = oDataLoader.LoadUdoChildTables(cmbUdo.SelectedItem(0))
            cmbChildTable.DataSource = oDataSource
            cmbChildTable.DisplayMember = "TableName"
        Catch ex As Exception
            ' Clearing the child list on failure keeps the previous UDO's child tables from being
            ' queued with this UDO.
            cmbChildTable.DataSource = Nothing
            LogAndShowError("LoadData", ex)
        End Try

    End Sub
End Class
