Imports Lorsavel

Public Class ExcelTests

    <Fact>
    Public Sub ReadsTheSheetsAndASheetOfAWorkbook()
        Dim vSheets = New Loaders().GetExcelSheets(ExcelConnStrings.ExcelVer.Excel12, "demo.xlsx", True)
        Assert.True(vSheets.Result, vSheets.ResultMessage)
        ' The sheet name is the third column of each row; UdoTests picks Head and Lines by their
        ' positions 2 and 3 in this order.
        Assert.Equal({"UDT", "UDT2", "Head", "Lines"}, vSheets.Data.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(2))))

        Dim vSheet = New Loaders().LoadExcel(ExcelConnStrings.ExcelVer.Excel12, "demo.xlsx", "UDT")
        Assert.True(vSheet.Result, vSheet.ResultMessage)
        ' The header #Note is kept as a column name like the others.
        Assert.Equal({"Code", "Name", "U_Color", "U_Size", "#Note"}, vSheet.Data.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal(2, vSheet.Data.Rows.Count)
        Assert.Equal("A2", vSheet.Data.Rows(1)("Code"))
        ' Rows(1) is the second data row, A2, whose empty U_Color cell comes back as DBNull rather
        ' than an empty string.
        Assert.True(IsDBNull(vSheet.Data.Rows(1)("U_Color")))
    End Sub

    <Fact>
    Public Sub AMissingFileOrSheetFails()
        ' Both loaders report an absent file with the same fixed text.
        Assert.Equal("File doesn't exists", New Loaders().GetExcelSheets(ExcelConnStrings.ExcelVer.Excel12, "none.xlsx").ResultMessage)
        Assert.Equal("File doesn't exists", New Loaders().LoadExcel(ExcelConnStrings.ExcelVer.Excel12, "none.xlsx", "UDT").ResultMessage)

        ' An unknown sheet fails with a message that names it.
        Dim vSheet = New Loaders().LoadExcel(ExcelConnStrings.ExcelVer.Excel12, "demo.xlsx", "Nothere")
        Assert.False(vSheet.Result)
        Assert.Contains("Nothere", vSheet.ResultMessage)
    End Sub

    <Fact>
    Public Sub ASortedGridMarksTheRowOfTheSheet()
        RunApp(Sub()
                   Dim vSheet As New basicSheet With {.Data = New DataTable()}
                   vSheet.Data.Columns.Add("Code")
                   vSheet.Data.Rows.Add("A1")
                   vSheet.Data.Rows.Add("A2")
                   ShowSheetData(vSheet)
                   Dim vGrid As DataGridView = vSheet.frmDisplay.dataGV
                   ' Sorting descending puts A2 above A1, so grid row 0 and sheet row 0 no longer
                   ' match.
                   vGrid.Sort(vGrid.Columns("Code"), ComponentModel.ListSortDirection.Descending)

                   ' Row 0 means the sheet's first row, A1, so the mark must land on the grid row
                   ' holding A1, which is now the second one.
                   vSheet.frmDisplay.SetRowStatus(0, frmDisplayExcelData.RowStatus.Failed, "Error")
                   Dim vRow = vGrid.Rows.Cast(Of DataGridViewRow).Single(Function(r) CStr(r.Cells("Code").Value) = "A1")
                   Assert.Equal("Error", vRow.Cells("--Result--").Value)
                   Assert.Equal(Drawing.Color.OrangeRed, vRow.Cells(0).Style.BackColor)
               End Sub)
    End Sub

    <Fact>
    Public Sub PickingAWorkbookFillsTheSheetList()
        Dim vFolder As String = NewDemoCompany()
        RunApp(Sub()
                   Connect(vFolder, "DEMO")
                   oMainForm.mnUdtAdd.PerformClick()
                   Dim vForm = Child(Of frmUdtMigration)()
                   PickFile(vForm.OpenExcelFiles, "demo.xlsx")
                   ' demo.xlsx has four sheets, so picking it fills the list with all of them.
                   Assert.Equal(4, vForm.cmbSheetName.Items.Count)

                   vForm.btnAddData.PerformClick()
                   Dim vRow As ListViewItem = vForm.ListV.Items(0)
                   ' The queued row shows the file path, the sheet and the target table DEMO_UDT.
                   Assert.Equal({vForm.txtFile.Text, "UDT", "DEMO_UDT"}, vRow.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(i) i.Text))

                   ' The Delete key takes the selected row off the queue.
                   vRow.Selected = True
                   ' OnKeyDown is protected, so reflection raises the list's KeyDown as a pressed
                   ' key would.
                   GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(vForm.ListV, {New KeyEventArgs(Keys.Delete)})
                   Assert.Equal(0, vForm.ListV.Items.Count)
               End Sub)
    End Sub
End Class
