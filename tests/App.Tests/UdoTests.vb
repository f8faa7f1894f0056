''' <summary>
''' Drives the UDO migration and view/delete windows against a fresh demo company and checks the
''' result by reading DEMO_HEAD and DEMO_LINES straight from the database. Each test connects first,
''' then OpenAddData picks demo.xlsx so its sheets fill the sheet list before Queue selects them by
''' position. Migrate queues the Head sheet as the main table and the Lines sheet as child table 1,
''' then processes the queue. Records and Lines read the tables back for comparison.
''' </summary>
Public Class UdoTests

    ''' <summary>
    ''' Queues a sheet of demo.xlsx for DEMO_UDO: child table 0 is "--None--", the main table.
    ''' </summary>
    Private Sub Queue(ByVal pForm As frmUdoMigration, ByVal pSheet As Integer, ByVal pChildTable As Integer)
        pForm.cmbSheetName.SelectedIndex = pSheet
        pForm.cmbChildTable.SelectedIndex = pChildTable
        pForm.btnAddData.PerformClick()
    End Sub

    Private Function OpenAddData() As frmUdoMigration
        oMainForm.mnUdoAdd.PerformClick()
        Dim vForm = Child(Of frmUdoMigration)()
        PickFile(vForm.OpenExcelFiles, "demo.xlsx")
        Return vForm
    End Function

    ''' <summary>
    ''' Every line of DEMO_UDO as Code/LineId/U_Color/U_Size, in that order.
    ''' </summary>
    Private Function Lines() As String()
        ' Sorting the joined rows makes the comparison independent of the order the table returns
        ' them in.
        Return New dataLoaders().LoadTableData("DEMO_LINES").Rows.Cast(Of DataRow).Select(Function(r) String.Join("/", r.ItemArray)).OrderBy(Function(l) l).ToArray()
    End Function

    Private Function Records() As String()
        Return New dataLoaders().LoadTableData("DEMO_HEAD").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Code"))).ToArray()
    End Function

    ''' <summary>
    ''' Migrates the Head sheet (H1, H2) with the Lines sheet (two lines of H1, one of H2).
    ''' </summary>
    Private Sub Migrate()
        Dim vForm = OpenAddData()
        ' The main table must be queued before its child, as TheQueueTakesOneMainTableFirst
        ' checks.
        Queue(vForm, 2, 0)
        Queue(vForm, 3, 1)
        vForm.btnProcess.PerformClick()
    End Sub

    <Fact>
    Public Sub MigratesRecordsWithTheirLines()
        Dim vFolder As String = NewDemoCompany()
        RunApp(Sub()
                   Connect(vFolder, "DEMO")
                   Migrate()
                   Dim vGrid = Child(Of frmDisplayExcelData)().dataGV
                   Assert.Equal({"Ok", "Ok"}, vGrid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("--Result--").Value)))
                   Assert.Equal({"H1", "H2"}, Records())
                   ' LineIds count from 1 within each record, as H2's single line with LineId 1
                   ' shows.
                   Assert.Equal({"H1/1/Red/1", "H1/2/Blue/2", "H2/1/Green/3"}, Lines())

                   ' Migrated again, both records exist: each row is marked failed and nothing is added.
                   Migrate()
                   vGrid = Child(Of frmDisplayExcelData)().dataGV
                   ' Grid row 1 is H2; its Add fails on the unique Code, and since the record and
                   ' its lines are written in one transaction no line is added.
                   Assert.Contains("UNIQUE", CStr(vGrid.Rows(1).Cells("--Result--").Value))
                   Assert.Equal(Drawing.Color.OrangeRed, vGrid.Rows(1).Cells(0).Style.BackColor)
                   Assert.Equal(3, Lines().Length)
               End Sub)
    End Sub

    <Fact>
    Public Sub TheQueueTakesOneMainTableFirst()
        Dim vFolder As String = NewDemoCompany()
        RunApp(Sub()
                   Connect(vFolder, "DEMO")
                   Dim vForm = OpenAddData()
                   Queue(vForm, 3, 1)
                   Assert.Equal("First item cannot be an UDO child table", oMainForm.lblstatus.Text)
                   Assert.Equal(0, vForm.ListV.Items.Count)

                   Queue(vForm, 2, 0)
                   ' Sheet 0, UDT, is a second main table and is refused, leaving Head as the only
                   ' queued item.
                   Queue(vForm, 0, 0)
                   Assert.Equal("Only one UDO main table can be migrated in a process.", oMainForm.lblstatus.Text)
                   Assert.Equal({"Head", "DEMO_UDO", "False", "--None--"}, vForm.ListV.Items.Cast(Of ListViewItem).Single().SubItems.Cast(Of ListViewItem.ListViewSubItem).Skip(1).Select(Function(i) i.Text))
               End Sub)
    End Sub

    <Fact>
    Public Sub ViewDeleteRemovesALineThenARecord()
        Dim vFolder As String = NewDemoCompany()
        RunApp(Sub()
                   Connect(vFolder, "DEMO")
                   Migrate()
                   oMainForm.mnUdoViewDelete.PerformClick()
                   Dim vForm = Child(Of frmUdoViewDelete)()
                   vForm.cmbChildTable.SelectedIndex = 1
                   vForm.btnLoadData.PerformClick()
                   Assert.Equal(3, vForm.dgv.Rows.Count)
                   DeleteFirstRow(vForm.dgv, vForm.btnDeleteSelected)
                   Assert.Equal({"H1/2/Blue/2", "H2/1/Green/3"}, Lines())
                   Assert.Equal({"H1", "H2"}, Records())

                   vForm.cmbChildTable.SelectedIndex = 0
                   vForm.btnLoadData.PerformClick()
                   ' Deleting record H1 also takes its remaining line, leaving only H2 and its
                   ' line.
                   DeleteFirstRow(vForm.dgv, vForm.btnDeleteSelected)
                   Assert.Equal({"H2"}, vForm.dgv.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("Code").Value)))
                   Assert.Equal({"H2/1/Green/3"}, Lines())
               End Sub)
    End Sub
End Class
