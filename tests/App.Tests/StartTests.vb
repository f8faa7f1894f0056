Imports System.Configuration
Imports System.IO

Public Class StartTests

    <Fact>
    Public Sub StartOpensTheMainWindow()
        RunApp(Sub()
                   Assert.True(oMainForm.IsMdiContainer)
                   Assert.True(oMainForm.Visible)
                   ' The & marks each menu's access key and is part of the item text.
                   Assert.Equal({"&Main", "Data", "&Windows", "&Help"}, oMainForm.MenuStrip.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text))
                   Assert.Equal("Not connected to a company", oMainForm.statusCompany.Text)
               End Sub)
    End Sub

    <Fact>
    Public Sub ConnectToTheDemoCompanySavesTheSettingsAndDisconnects()
        ' Each test gets its own copy of the demo database, so data written in one test is not
        ' seen by another.
        Dim vFolder As String = NewDemoCompany()
        RunApp(Sub()
                   Dim vDialog = Connect(vFolder, "DEMO")
                   ' A successful login closes and disposes the dialog.
                   Assert.True(vDialog.IsDisposed)
                   ' Demo Company is the CompanyName read from the CompanyInfo table of DEMO.db.
                   Assert.Equal("Connected to Demo Company", oMainForm.statusCompany.Text)
                   Assert.Equal("Succesfully connected to a company", oMainForm.lblstatus.Text)
                   Assert.False(oMainForm.mnLogin.Enabled)
                   Assert.True(oMainForm.mnLogOut.Enabled)

                   Dim vSaved As String = File.ReadAllText(ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None).FilePath)
                   ' The saved configuration holds the server folder but neither password, both of
                   ' which Connect filled with text containing secret.
                   Assert.Contains("value=""" & vFolder & """", vSaved)
                   Assert.DoesNotContain("secret", vSaved)

                   oMainForm.mnLogOut.PerformClick()
                   ' Logging out disconnects and turns the menus and status back to their state
                   ' before login.
                   Assert.False(oCompany.Connected)
                   Assert.Equal("Not connected to a company", oMainForm.statusCompany.Text)
                   Assert.True(oMainForm.mnLogin.Enabled)
                   Assert.False(oMainForm.mnLogOut.Enabled)

                   ' The dialog opens with the database types and empty password boxes (under Mono the
                   ' saved settings are read again only at the next start).
                   oMainForm.mnLogin.PerformClick()
                   Dim vAgain = Child(Of frmConnectToCompany)()
                   Assert.Equal("", vAgain.txtDBPassword.Text)
                   ' One entry per value of BoDataServerTypes, two with these enums.
                   Assert.Equal([Enum].GetValues(GetType(SAPbobsCOM.BoDataServerTypes)).Length, vAgain.cmbDBType.Items.Count)
               End Sub)
    End Sub

    <Fact>
    Public Sub ConnectToAMissingDatabaseShowsTheErrorAndLogsIt()
        Dim vFolder As String = NewDemoCompany()
        RunApp(Sub()
                   ' No NOSUCHDB.db exists in the folder, so Connect fails with a message naming
                   ' the database, which the status line shows after its code.
                   Connect(vFolder, "NOSUCHDB")
                   Assert.False(oCompany.Connected)
                   Assert.StartsWith("Error. Code: ", oMainForm.lblstatus.Text)
                   Assert.Contains("NOSUCHDB", oMainForm.lblstatus.Text)
                   Assert.Equal("Not connected to a company", oMainForm.statusCompany.Text)
                   ' The failure is also written to Log.txt in the program's folder.
                   Assert.Contains("Error connection to Company", File.ReadAllText(Path.Combine(Application.StartupPath, "Log.txt")))
               End Sub)
    End Sub

    <Fact>
    Public Sub AStatusMessageIsHiddenOnTheWindowThread()
        RunApp(Sub()
                   ' -1 means Elapsed has not yet been raised; the loop pumps window messages for
                   ' up to five seconds so a handler run on the window thread can execute.
                   Dim vThread As Integer = -1
                   Dim vElapsed As Timers.ElapsedEventHandler = Sub() vThread = Threading.Thread.CurrentThread.ManagedThreadId
                   AddHandler TimerStatus.Elapsed, vElapsed
                   StatusBar_SetMessage("Shown", MsgType.MsgInfo, 50)
                   Dim vEnd As Date = Date.Now.AddSeconds(5)
                   While vThread = -1 AndAlso Date.Now < vEnd
                       Application.DoEvents()
                   End While
                   RemoveHandler TimerStatus.Elapsed, vElapsed

                   ' Elapsed must have run on the test's own thread, the window thread, and hidden
                   ' the status label.
                   Assert.Equal(Threading.Thread.CurrentThread.ManagedThreadId, vThread)
                   Assert.False(oMainForm.lblstatus.Visible)
               End Sub)
    End Sub

    <Fact>
    Public Sub CloseAllClosesTheChildWindows()
        RunApp(Sub()
                   oMainForm.mnLogin.PerformClick()
                   oMainForm.mnUdtViewDelete.PerformClick()
                   ' The login dialog and the UDT view/delete window are both MDI children.
                   Assert.Equal(2, oMainForm.MdiChildren.Length)
                   oMainForm.CloseAllToolStripMenuItem.PerformClick()
                   Assert.Empty(oMainForm.MdiChildren)
               End Sub)
    End Sub
End Class
