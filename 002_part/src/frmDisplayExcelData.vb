Public Class frmDisplayExcelData
    Public Enum RowStatus
        Success
        Failed
    End Enum
    Private oDataSource As DataTable
    ''' <summary>
    ''' pRow is the grid row index, in the order of the table given to SetDataSource; a bad index is
    ''' logged, not thrown.
    ''' </summary>
    Public Sub SetRowStatus(pRow As Integer, pRowStatus As RowStatus, pMessage As String)
        Try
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
