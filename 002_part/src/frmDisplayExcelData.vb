Public Class frmDisplayExcelData
    Public Enum RowStatus
        Success
        Failed
    End Enum
    Private oDataSource As DataTable
    ''' <summary>
    ''' pRow is the row index in the table given to SetDataSource; the grid row that shows that table
    ''' row is marked, even after the grid is sorted (it is looked up only then, as an unsorted grid
    ''' keeps the table's order). A bad index is logged, not thrown.
    ''' </summary>
    Public Sub SetRowStatus(pRow As Integer, pRowStatus As RowStatus, pMessage As String)
        Try
            If oDataSource.DefaultView.Sort <> "" Then pRow = oDataSource.DefaultView.Cast(Of DataRowView).ToList.FindIndex(Function(v) v.Row Is oDataSource.Rows(pRow))
            dataGV.Rows(pRow).Cells("--Result--").Value = pMessage
            For iField As Integer = 0 To dataGV.ColumnCount - 1
                Select Case pRowStatus
                    Case RowStatus.Success
                        dataGV.Rows(pRow).Cells(iField).Style.BackColor = Color.LightGreen
                    Case RowStatus.Failed
                        dataGV.Rows(pRow).Cells(iField).Style.BackColor = Color.OrangeRed
                End Select
            Next
        Catch ex As Exception
            LogError("SetRowStatus", ex)
        End Try
    End Sub
    Public Sub SetDataSource(pDS As DataTable)
        Try
            ' Copy so the caller's table does not gain the --Result-- column.
            oDataSource = pDS.Copy()
            oDataSource.Columns.Add("--Result--")
            dataGV.DataSource = oDataSource
        Catch ex As Exception
            LogError("SetDataSource", ex)
        End Try
    End Sub
End Class
