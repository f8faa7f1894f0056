''' <summary>
''' Tests drive the app's forms by clicking menus and buttons to move spreadsheet sheets into the
''' DEMO_UDT table, to check the connection guard, and to delete rows. Most tests create a fresh
''' demo company, run the app, connect, then check both the forms' grids and the table read back
''' through dataLoaders. MigrateSheets queues sheets and processes them, and Codes returns the
''' table's Code column in row order.
''' </summary>
Public Class UdtTests

    ''' <summary>
    ''' Queues the sheets of demo.xlsx with the given indexes for DEMO_UDT and migrates them.
    ''' </summary>
    Private Sub MigrateSheets(ByVal ParamArray pSheets() As Integer)
        ' The menu click opens the migration form, so it must come before Child looks that form
        ' up.
        oMainForm.mnUdtAdd.PerformClick()
        Dim vForm = Child(Of frmUdtMigration)()
        PickFile(vForm.OpenExcelFiles, "demo.xlsx")
        ' Sheets are queued in the order given, and btnProcess runs only after all of them are
        ' queued.
        For Each vSheet As Integer In pSheets
            vForm.cmbSheetName.SelectedIndex = vSheet
            vForm.btnAddData.PerformClick()
        Next
        vForm.btnProcess.PerformClick()
    End Sub

    Private Function Codes() As String()
        ' Callers compare this result against ordered arrays, so the row order of LoadTableData
        ' matters here.
        Return New dataLoaders().LoadTableData("DEMO_UDT").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Code"))).ToArray()
    End Function

    <Fact>
    Public Sub MigratesSheetsAndMarksEachRow()
        Dim vFolder As String = NewDemoCompany()
        RunApp(Sub()
                   Connect(vFolder, "DEMO")
                   ' UDT adds A1 and A2; UDT2 adds A1 again, which fails, and A3.
                   MigrateSheets(0, 1)
                   ' One display form is expected for each migrated sheet, so sheets 0 and 1 give
                   ' two grids.
                   Dim vGrids = oMainForm.MdiChildren.OfType(Of frmDisplayExcelData).Select(Function(f) f.dataGV).ToArray()
                   Assert.Equal(2, vGrids.Length)
                   Assert.Equal({"Ok", "Ok"}, vGrids(0).Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("--Result--").Value)))
                   Assert.Equal(Drawing.Color.LightGreen, vGrids(0).Rows(0).Cells(0).Style.BackColor)

                   Assert.Contains("UNIQUE", CStr(vGrids(1).Rows(0).Cells("--Result--").Value))
                   Assert.Equal(Drawing.Color.OrangeRed, vGrids(1).Rows(0).Cells(0).Style.BackColor)
                   Assert.Equal("Ok", vGrids(1).Rows(1).Cells("--Result--").Value)

                   ' A3 from the second sheet is stored after its duplicate A1 fails, so one
                   ' failed row does not stop the remaining rows.
                   Assert.Equal({"A1", "A2", "A3"}, Codes())
                   Dim vRows = New dataLoaders().LoadTableData("DEMO_UDT").Rows
                   Assert.Equal({"Red one", "Red", "1"}, {vRows(0)("Name"), vRows(0)("U_Color"), vRows(0)("U_Size")})
                   ' A2's empty U_Color cell leaves the field empty, not holding A1's "Red".
                   Assert.Equal("", vRows(1)("U_Color").ToString())
               End Sub)
    End Sub

    <Fact>
    Public Sub AddDataNeedsAConnection()
        RunApp(Sub()
                   oMainForm.mnUdtAdd.PerformClick()
                   ' Without a connection the click only sets the status text and opens no child
                   ' form.
                   Assert.Equal("Not connected to a company", oMainForm.lblstatus.Text)
                   Assert.Empty(oMainForm.MdiChildren)
               End Sub)
    End Sub

    <Fact>
    Public Sub ViewDeleteRemovesTheSelectedRow()
        Dim vFolder As String = NewDemoCompany()
        RunApp(Sub()
                   Connect(vFolder, "DEMO")
                   MigrateSheets(0)
                   oMainForm.mnUdtViewDelete.PerformClick()
                   Dim vForm = Child(Of frmUdtViewDelete)()
                   Assert.Equal({"DEMO_UDT"}, vForm.cmbUdt.Items.Cast(Of DataRowView).Select(Function(r) CStr(r(0))))
                   vForm.btnLoadData.PerformClick()
                   ' Only sheet 0 was migrated, so the grid holds A1 and A2.
                   Assert.Equal(2, vForm.dgv.Rows.Count)

                   ' The deletion is checked both in the grid and in a fresh read of the table.
                   DeleteFirstRow(vForm.dgv, vForm.btnDeleteSelected)
                   Assert.Equal({"A2"}, vForm.dgv.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("Code").Value)))
                   Assert.Equal({"A2"}, Codes())
               End Sub)
    End Sub
End Class
