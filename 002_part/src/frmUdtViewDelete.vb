''' <summary>
''' A Windows form lists user-defined tables in a combo box and shows the chosen table's rows in a
''' grid. It deletes the grid's selected rows through a SAPbobsCOM UserTable. LoadData stores the
''' table name in oSelectedUDT, and Delete reads it, so data must be loaded before deleting. Errors
''' are logged and shown rather than rethrown.
''' </summary>
Public Class frmUdtViewDelete

    ''' <summary>
    ''' Table whose rows the grid shows. It is set only by LoadData and is empty until data has been
    ''' loaded.
    ''' </summary>
    Private oSelectedUDT As String = ""

    Private Sub frmUdtViewDelete_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LoadUDTs()
    End Sub

    Private Sub LoadUDTs()
        Try
            Dim oDataLoaders As New dataLoaders

            Dim oDataSource As DataTable = oDataLoaders.LoadUdts()

            cmbUdt.DataSource = oDataSource
            cmbUdt.DisplayMember = "TableName"
        Catch ex As Exception
            LogAndShowError("LoadUDTs", ex)
        End Try
    End Sub

    Private Sub btnLoadData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLoadData.Click
        LoadData()
    End Sub

    Private Sub LoadData()
        Try
            Dim oDataLoaders As New dataLoaders()
            ' Takes the first column of the selected data row bound to the combo box.
            oSelectedUDT = cmbUdt.SelectedItem(0)

            If oSelectedUDT = "" Then
                StatusBar_SetMessage("Load an User Defined Table", MsgType.MsgError, 5000)
                Return
            End If

            dgv.DataSource = oDataLoaders.LoadTableData(oSelectedUDT)

        Catch ex As Exception
            LogAndShowError("LoadData", ex)
        End Try
    End Sub

    Private Sub btnDeleteSelected_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDeleteSelected.Click
        Delete()
        ' Reloads the grid so that removed rows disappear.
        LoadData()
    End Sub

    Private Sub Delete()
        Dim oUserTable As SAPbobsCOM.UserTable = Nothing

        Try
            oUserTable = oCompany.UserTables.Item(oSelectedUDT)

            Dim i As Integer

            For i = 0 To dgv.SelectedRows.Count - 1
                ' GetByKey positions the table on the row's Code so that Remove deletes that
                ' record. A failure on one row is logged and the loop moves to the next row.
                If (oUserTable.GetByKey(dgv.SelectedRows(i).Cells("Code").Value)) Then
                    If (oUserTable.Remove() <> 0) Then
                        Dim sError As String = "Error removing from UDT " & oSelectedUDT & ". Code: " & dgv.SelectedRows(i).Cells("Code").Value & ". Error: " & oCompany.GetLastErrorCode() & "-" & oCompany.GetLastErrorDescription
                        LogData(sError)
                        StatusBar_SetMessage(sError, MsgType.MsgError, 5000)
                    End If
                Else
                    Dim sError As String = "Cannot get row from UDT " & oSelectedUDT & ". Code: " & dgv.SelectedRows(i).Cells("Code").Value & ". Error: " & oCompany.GetLastErrorCode() & "-" & oCompany.GetLastErrorDescription
                    LogData(sError)
                    StatusBar_SetMessage(sError, MsgType.MsgError, 5000)
                End If
            Next

        Catch ex As Exception
            LogAndShowError("DeleteSelected", ex)
        Finally
            ' Releases the COM object even if an exception ends the loop.
            Util_ReleaseObject(oUserTable)
        End Try

    End Sub
End Class
