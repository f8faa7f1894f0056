Imports SAPbobsCOM
Imports System.Windows.Forms
Imports System.Timers

Module mainModule
    Public oCompany As SAPbobsCOM.Company = New SAPbobsCOM.Company()
    Public oCmpSrv As CompanyService
    Public oMainForm As mainForm
    Friend WithEvents TimerStatus As New System.Timers.Timer


    ''' <summary>
    ''' oMainForm is the default instance mainForm, the one CheckCompanyStatus works on. The status
    ''' timer raises Elapsed on its thread, where the status label lives.
    ''' </summary>
    Public Sub Main()
        oMainForm = mainForm
        TimerStatus.SynchronizingObject = oMainForm
        Application.Run(oMainForm)
    End Sub

    Public Enum MsgType
        MsgError = 0
        MsgInfo = 1
        MsgOK = 2
    End Enum

    ''' <summary>
    ''' Keeps exactly one of the login and logout menu items enabled, matching the connection state.
    ''' </summary>
    Public Sub CheckCompanyStatus()
        If mainModule.oCompany.Connected Then
            mainForm.mnLogin.Enabled = False
            mainForm.mnLogOut.Enabled = True
            mainForm.statusCompany.Text = "Connected to " & oCompany.CompanyName
        Else
            mainForm.mnLogin.Enabled = True
            mainForm.mnLogOut.Enabled = False
            mainForm.statusCompany.Text = "Not connected to a company"
        End If
    End Sub

    Public Function CheckCompanyIsConnected() As Boolean
        If mainModule.oCompany.Connected = False Then
            StatusBar_SetMessage("Not connected to a company", MsgType.MsgError)
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' The status text also carries the stack trace, and the log entry is written under pSource.
    ''' </summary>
    Public Sub LogAndShowError(ByVal pSource As String, ByVal pException As Exception)
        Try
            StatusBar_SetMessage(pSource & ". " & pException.Message & ". " & pException.StackTrace, MsgType.MsgError)
            Log.LogError(pSource, pException)
        Catch eex As Exception
            Log.LogError("LogAndShowError", eex)
        End Try
    End Sub

    ''' <summary>
    ''' pTime is in milliseconds; the default 5000 shows a message for five seconds. A newer message
    ''' replaces the text and colour of an older one and restarts the countdown.
    ''' </summary>
    Public Sub StatusBar_SetMessage(ByVal pText As String, ByVal pType As MsgType, Optional ByVal pTime As Integer = 5000)
        Try
            SyncLock New Object
                With oMainForm
                    Select Case pType
                        Case MsgType.MsgInfo
                            .lblstatus.BackColor = Drawing.Color.FromArgb(159, 177, 203)
                        Case MsgType.MsgError
                            .lblstatus.BackColor = Drawing.Color.Orange
                        Case MsgType.MsgOK
                            .lblstatus.BackColor = Drawing.Color.FromArgb(127, 182, 123)
                    End Select
                    .lblstatus.Text = pText
                    .lblstatus.Visible = True

                    TimerStatus.Interval = pTime

                    TimerStatus.Start()
                End With
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub

    Private Sub TimerStatus_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles TimerStatus.Elapsed
        Try
            With oMainForm
                .lblstatus.Text = ""
                .lblstatus.Visible = False
                .lblstatus.BackColor = Drawing.Color.Transparent

                ' Text was cleared just above, so this always stops the timer: every message is
                ' shown once and then hidden.
                If .lblstatus.Text = "" Then
                    TimerStatus.Stop()
                End If
            End With
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Excel8 for an .xls workbook, Excel12 for any other.
    ''' </summary>
    Public Function GetExcelVersion(ByVal pFile As String) As ExcelConnStrings.ExcelVer
        If pFile.ToLower.EndsWith(".xls") Then Return ExcelConnStrings.ExcelVer.Excel8
        Return ExcelConnStrings.ExcelVer.Excel12
    End Function

    ''' <summary>
    ''' Fills pCombo with the workbook's sheets, showing TABLE_NAME (column 2), the sheet's name
    ''' without the trailing "$". A failed read shows its message in the status bar.
    ''' </summary>
    Public Sub LoadExcelSheets(ByVal pFile As String, ByVal pCombo As ComboBox)
        Dim oResult As LoadExcelObject = New Loaders().GetExcelSheets(GetExcelVersion(pFile), pFile, True)

        If Not oResult.Result Then
            StatusBar_SetMessage(oResult.ResultMessage, MsgType.MsgError, 5000)
            Exit Sub
        End If
        pCombo.DataSource = oResult.Data
        pCombo.DisplayMember = "TABLE_NAME"
    End Sub

    ''' <summary>
    ''' Reads the sheet pSheet.SheetName of the workbook pSheet.FileName into pSheet.Data. A failed
    ''' read shows its message in the status bar and returns False.
    ''' </summary>
    Public Function LoadSheetData(ByVal pSheet As basicSheet) As Boolean
        Dim oResult As LoadExcelObject = New Loaders().LoadExcel(GetExcelVersion(pSheet.FileName), pSheet.FileName, pSheet.SheetName)

        If Not oResult.Result Then
            StatusBar_SetMessage(oResult.ResultMessage, MsgType.MsgError, 5000)
            Return False
        End If
        pSheet.Data = oResult.Data
        Return True
    End Function

    ''' <summary>
    ''' Shows pSheet.Data in a new "Excel data" window inside the main window, kept as
    ''' pSheet.frmDisplay. The window is shown first, so its grid has the rows that SetRowStatus colours.
    ''' </summary>
    Public Sub ShowSheetData(ByVal pSheet As basicSheet)
        pSheet.frmDisplay = New frmDisplayExcelData
        pSheet.frmDisplay.MdiParent = oMainForm
        pSheet.frmDisplay.Show()
        pSheet.frmDisplay.SetDataSource(pSheet.Data)
    End Sub

    ''' <summary>
    ''' Obj is ByRef, so the caller's variable is set to Nothing as well. Objects that are not COM
    ''' objects are only cleared, and every call forces a garbage collection.
    ''' </summary>
    Public Sub Util_ReleaseObject(ByRef Obj As Object)
        If Not Obj Is Nothing Then
            Try
                If System.Runtime.InteropServices.Marshal.IsComObject(Obj) = True Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(Obj)
                End If
            Catch ex As Exception
            End Try

            Try
                If Not Obj Is Nothing Then
                    Obj = Nothing
                End If
            Catch ex As Exception
            End Try
            System.GC.Collect()
        End If
    End Sub

End Module
