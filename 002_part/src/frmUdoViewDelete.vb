''' <summary>
''' Lists user-defined objects (UDOs) and their child tables, shows the rows of the chosen table in
''' a grid, and deletes the rows selected in that grid through the SAP Business One DI API general
''' service. Picking a UDO fills the child-table list, and loading data records the chosen UDO and
''' child in two shared fields. Delete reads only those fields. A pick made in the lists after the
''' last load has no effect until data is loaded again. After each delete the grid is reloaded from
''' the database.
''' </summary>
Public Class frmUdoViewDelete
    ''' <summary>
    ''' Set only by LoadData; Delete uses these to choose the service and child collection.
    ''' </summary>
    Dim oSelectedUDO As String = "" : Dim oSelectedChild As String = ""

    Private Sub frmUdoViewDelete_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        LoadUDOs()
    End Sub
    Private Sub LoadUDOs()
        Try
            Dim oDataLoader As New dataLoaders
            Dim oDt As DataTable = oDataLoader.LoadUdos()
            cmbUdo.DataSource = oDt : cmbUdo.DisplayMember = "Code"
        Catch ex As Exception
            LogAndShowError("LoadUDOs", ex)
        End Try
    End Sub

    Private Sub cmbUdo_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbUdo.SelectedIndexChanged
        Try
            ' Rebinding the list can raise this event with no item selected (index -1), so that
            ' case is skipped.
            If cmbUdo.SelectedIndex < 0 Then Exit Sub
            Dim oDataLoader As New dataLoaders
            ' SelectedItem(0) is the first column of the selected row, passed on as the UDO code.
            Dim oDt As DataTable = oDataLoader.LoadUdoChildTables(cmbUdo.SelectedItem(0))
            cmbChildTable.DataSource = oDt : cmbChildTable.DisplayMember = "TableName" : cmbChildTable.ValueMember = "DBTableName"
        Catch ex As Exception
            ' Clears the child list so entries from the previously chosen UDO are not used.
            cmbChildTable.DataSource = Nothing
            LogAndShowError("LoadData", ex)
        End Try
    End Sub

    Private Sub btnLoadData_Click(sender As System.Object, e As System.EventArgs) Handles btnLoadData.Click
        LoadData()
    End Sub

    Private Sub LoadData()
        Try
            Dim oDataLoader As New dataLoaders
            oSelectedUDO = cmbUdo.SelectedItem(0) : oSelectedChild = cmbChildTable.SelectedItem(0)
            ' Stops only when both names are empty; one empty name still proceeds.
            If oSelectedChild = "" And oSelectedUDO = "" Then StatusBar_SetMessage("Load an UDO table", MsgType.MsgError, 5000) : Exit Sub
            ' SelectedValue is the child's DBTableName, so the grid shows that database table.
            dgv.DataSource = oDataLoader.LoadTableData(cmbChildTable.SelectedValue)
        Catch ex As Exception
            LogAndShowError("LoadData", ex)
        End Try
    End Sub

    Private Sub btnDeleteSelected_Click(sender As System.Object, e As System.EventArgs) Handles btnDeleteSelected.Click
        Delete()
        ' Always reloads afterwards, since Delete catches its own errors and the grid must show
        ' what was actually removed.
        LoadData()
    End Sub

    Private Sub Delete()
        Try
            If oSelectedChild = "" And oSelectedUDO = "" Then StatusBar_SetMessage("Load an UDO table", MsgType.MsgError, 5000) : Exit Sub
            ' An empty or "--None--" child means header records are shown, so whole records are
            ' deleted by Code.
            If oSelectedChild <> "" And oSelectedChild <> "--None--" Then
                DeleteSelectedChild()
            Else
                DeleteSelected()
            End If
        Catch ex As Exception
            LogAndShowError("Delete", ex)
        End Try
    End Sub
    Private Sub DeleteSelected()
        Try
            Dim oService As SAPbobsCOM.GeneralService
            Dim oParams As SAPbobsCOM.GeneralDataParams
            oCmpSrv = oCompany.GetCompanyService() : oService = oCmpSrv.GetGeneralService(oSelectedUDO)
            oParams = oService.GetDataInterface(SAPbobsCOM.GeneralServiceDataInterfaces.gsGeneralDataParams)
            Dim iRow As Integer
            ' The first failure jumps to the Catch, and records already deleted stay deleted.
            For iRow = 0 To dgv.SelectedRows.Count - 1
                oParams.SetProperty("Code", dgv.SelectedRows(iRow).Cells("Code").Value)
                oService.Delete(oParams)
            Next

        Catch ex As Exception
            LogAndShowError("DeleteSelected", ex)
        End Try
    End Sub

    Private Sub DeleteSelectedChild()
        Dim oService As SAPbobsCOM.GeneralService = Nothing
        Dim oGeneralData As SAPbobsCOM.GeneralData = Nothing
        Dim oChildren As SAPbobsCOM.GeneralDataCollection
        Dim oParams As SAPbobsCOM.GeneralDataParams = Nothing
        Try
            oService = oCmpSrv.GetGeneralService(oSelectedUDO)
            oParams = oService.GetDataInterface(SAPbobsCOM.GeneralServiceDataInterfaces.gsGeneralDataParams)
            Dim iRow, iLine As Integer
            'Delete the selected child lines
            For iRow = 0 To dgv.SelectedRows.Count - 1
                oParams.SetProperty("Code", dgv.SelectedRows(iRow).Cells("Code").Value)
                ' Each selected row re-reads its parent record. For example, two selected lines of
                ' one Code give two read-remove-update cycles.
                oGeneralData = oService.GetByParams(oParams)
                oChildren = oGeneralData.Child(oSelectedChild)
                For iLine = 0 To oChildren.Count - 1
                    If oChildren.Item(iLine).GetProperty("LineId") = CInt(dgv.SelectedRows(iRow).Cells("LineId").Value) Then
                        oChildren.Remove(iLine)
                        ' Removing shifts later items down, while the loop bound was fixed at the
                        ' start, so continuing could index past the end.
                        Exit For
                    End If
                Next
                oService.Update(oGeneralData)
            Next

        Catch ex As Exception
            LogAndShowError("DeleteSelectedChild", ex)
        End Try
    End Sub
End Class
