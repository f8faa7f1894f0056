Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.ExceptionServices
Imports Mono.Data.Sqlite

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the program through its own Sub Main and runs a test inside its message loop.
''' </summary>
Module Helpers

    Public Sub RunApp(ByVal pTest As Action)
        Dim vError As ExceptionDispatchInfo = Nothing
        Dim vIdle As EventHandler = Nothing
        vIdle = Sub()
                    RemoveHandler Application.Idle, vIdle
                    Try
                        pTest()
                    Catch ex As Exception
                        vError = ExceptionDispatchInfo.Capture(ex)
                    End Try
                    If oCompany.Connected Then oCompany.Disconnect()
                    oMainForm.Close()
                End Sub
        AddHandler Application.Idle, vIdle
        mainModule.Main()
        If vError IsNot Nothing Then vError.Throw()
    End Sub

    ''' <summary>
    ''' A new copy of the demo company in a folder of its own; returns the folder.
    ''' </summary>
    Public Function NewDemoCompany() As String
        Dim vFolder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(vFolder)
        Using vConnection As New SqliteConnection("Data Source=" & Path.Combine(vFolder, "DEMO.db"))
            vConnection.Open()
            Using vCommand As New SqliteCommand(File.ReadAllText("DEMO.sql"), vConnection)
                vCommand.ExecuteNonQuery()
            End Using
        End Using
        Return vFolder
    End Function

    Public Function Child(Of T As Form)() As T
        Return oMainForm.MdiChildren.OfType(Of T)().Last()
    End Function

    ''' <summary>
    ''' Main > Connect to a company, filled in and logged in as a user would.
    ''' </summary>
    Public Function Connect(ByVal pFolder As String, ByVal pDatabase As String) As frmConnectToCompany
        oMainForm.mnLogin.PerformClick()
        Dim vDialog = Child(Of frmConnectToCompany)()
        vDialog.txtDBServer.Text = pFolder
        vDialog.txtDBName.Text = pDatabase
        vDialog.txtDBPassword.Text = "dbsecret"
        vDialog.txtCompanyPassword.Text = "companysecret"
        vDialog.cmdLogInComp.PerformClick()
        Return vDialog
    End Function

    ''' <summary>
    ''' Selects the grid's first row alone and presses the delete button.
    ''' </summary>
    Public Sub DeleteFirstRow(ByVal pGrid As DataGridView, ByVal pDelete As Button)
        pGrid.ClearSelection()
        pGrid.Rows(0).Selected = True
        pDelete.PerformClick()
    End Sub

    ''' <summary>
    ''' Picks a workbook as the file dialog does when the user presses OK.
    ''' </summary>
    Public Sub PickFile(ByVal pDialog As OpenFileDialog, ByVal pFile As String)
        pDialog.FileName = Path.GetFullPath(pFile)
        GetType(FileDialog).GetMethod("OnFileOk", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(pDialog, {New CancelEventArgs()})
    End Sub
End Module
