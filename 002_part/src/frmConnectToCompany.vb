' Lets the user enter server, database, license and login details, then connects the shared
' oCompany object with them. On load, the database-type list is filled from the server-type
' enumeration, and the fields are filled from the exe config's appSettings, so the form opens with
' the values last saved. After a successful connect, the form saves those fields, takes oCmpSrv
' from the company, runs CheckCompanyStatus and closes. After a failed connect, it reports the
' error, disconnects and clears oCmpSrv. Passwords are never loaded or saved.
Imports System.Configuration

Public Class frmConnectToCompany

    Private Sub cmdLogInComp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLogInComp.Click
        Dim ErrCod As Integer
        Dim ErrMsg As String
        ErrMsg = ""
        Try

            oCompany.SLDServer = txtSLDServer.Text
            oCompany.Server = txtDBServer.Text
            oCompany.CompanyDB = txtDBName.Text

            ' The combo holds the enumeration values themselves, so SelectedItem can be assigned
            ' directly as the server type.
            oCompany.DbServerType = cmbDBType.SelectedItem
            oCompany.DbUserName = txtDBUserName.Text
            oCompany.DbPassword = txtDBPassword.Text

            oCompany.UserName = txtCompanyUserName.Text
            oCompany.Password = txtCompanyPassword.Text

            oCompany.language = SAPbobsCOM.BoSuppLangs.ln_English

            ' Host and port are joined with a colon, e.g. "lic" and "30000" give "lic:30000".
            oCompany.LicenseServer = txtLicenseServer.Text & ":" & txtLicensePort.Text

            Me.Cursor = Cursors.WaitCursor
            Dim lRetCode As Integer
            lRetCode = oCompany.Connect()
            StatusBar_SetMessage("Connecting to company...", MsgType.MsgInfo, 5000)

            ' A nonzero return code means failure, and GetLastError fills ErrCod and ErrMsg by
            ' reference.
            If lRetCode <> 0 Then
                oCompany.GetLastError(ErrCod, ErrMsg)
                StatusBar_SetMessage("Error. Code: " & ErrCod & ". Msg: " & ErrMsg, MsgType.MsgError, 5000)
                Log.LogData(String.Format("Error connection to Company. Code {0}. Msg: {1}", ErrCod, ErrMsg))
                oCompany.Disconnect()
                oCmpSrv = Nothing
                Me.Cursor = Cursors.Default
                Exit Sub
            End If
            ' Saving only after a successful connect keeps values that fail to connect out of the
            ' config.
            SaveConfig()
            StatusBar_SetMessage("Succesfully connected to a company", MsgType.MsgOK, 5000)
            oCmpSrv = oCompany.GetCompanyService

            Me.Cursor = Cursors.Default
            CheckCompanyStatus()
            Me.Close()
        Catch ex As Exception
            LogAndShowError("Connecting", ex)
        End Try
    End Sub

    Private Sub LogInForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim type As SAPbobsCOM.BoDataServerTypes
        ' Items are added in GetValues order, so the stored DatabaseType index refers to this
        ' order.
        For Each type In [Enum].GetValues(GetType(SAPbobsCOM.BoDataServerTypes))
            cmbDBType.Items.Add(type)
        Next
        LoadConfig()
    End Sub

    Private Sub LoadConfig()
        Try
            txtSLDServer.Text = ConfigurationManager.AppSettings("SLDServer")
            txtDBServer.Text = ConfigurationManager.AppSettings("DbServerName")
            txtDBName.Text = ConfigurationManager.AppSettings("DatabaseName")
            txtDBUserName.Text = ConfigurationManager.AppSettings("DbUserName")
            txtCompanyUserName.Text = ConfigurationManager.AppSettings("CompanyUserName")

            txtLicenseServer.Text = ConfigurationManager.AppSettings("LicenseServer")
            txtLicensePort.Text = ConfigurationManager.AppSettings("LicenseServerPort")

            ' If DatabaseType is missing, non-numeric or out of range, the inner Try leaves the
            ' type unselected without logging it.
            Try
                cmbDBType.SelectedIndex = CInt(ConfigurationManager.AppSettings("DatabaseType"))
            Catch ex As Exception
            End Try
        Catch ex As Exception
            Log.LogError("Error loading default settings from settings", ex)
        End Try
    End Sub

    Private Sub SaveConfig()
        Try
            Dim configFile As Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)

            ' A key missing from the config makes this line throw, so the error is logged and
            ' nothing is saved.
            configFile.AppSettings.Settings("SLDServer").Value = txtSLDServer.Text
            configFile.AppSettings.Settings("DbServerName").Value = txtDBServer.Text
            configFile.AppSettings.Settings("DatabaseName").Value = txtDBName.Text
            ' With no type selected, -1 is stored, and on the next load that clears the selection
            ' again.
            configFile.AppSettings.Settings("DatabaseType").Value = CStr(cmbDBType.SelectedIndex)
            configFile.AppSettings.Settings("DbUserName").Value = txtDBUserName.Text
            configFile.AppSettings.Settings("CompanyUserName").Value = txtCompanyUserName.Text

            configFile.AppSettings.Settings("LicenseServer").Value = txtLicenseServer.Text
            configFile.AppSettings.Settings("LicenseServerPort").Value = txtLicensePort.Text
            ' RefreshSection drops the cached appSettings so the next read sees the new values.
            configFile.Save(ConfigurationSaveMode.Modified, True)
            ConfigurationManager.RefreshSection("appSettings")
        Catch ex As Exception
            Log.LogError("Error saving settings", ex)
        End Try
    End Sub
End Class
