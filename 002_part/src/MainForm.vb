' An MDI parent window whose menu handlers open tool windows as child forms inside it: a login
' form, view/delete forms for user-defined objects and tables, and migration forms for adding
' them. The two add handlers open their form only after CheckCompanyIsConnected confirms a
' connection. Logging out disconnects the shared oCompany object and then refreshes status through
' CheckCompanyStatus. Failures in these handlers are routed to LogAndShowError with a label naming
' the action.
Imports SAPbobsCOM

Public Class mainForm

    Private m_ChildFormNumber As Integer

    Private Sub ExitToolsStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub CutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub CopyToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub PasteToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub CascadeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CascadeToolStripMenuItem.Click
        Me.LayoutMdi(MdiLayout.Cascade)
    End Sub

    Private Sub TileVerticleToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TileVerticalToolStripMenuItem.Click
        Me.LayoutMdi(MdiLayout.TileVertical)
    End Sub

    Private Sub TileHorizontalToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TileHorizontalToolStripMenuItem.Click
        Me.LayoutMdi(MdiLayout.TileHorizontal)
    End Sub

    Private Sub ArrangeIconsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.LayoutMdi(MdiLayout.ArrangeIcons)
    End Sub

    Private Sub CloseAllToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CloseAllToolStripMenuItem.Click
        ' Close all child forms of the parent.
        For Each ChildForm As Form In Me.MdiChildren
            ChildForm.Close()
        Next
    End Sub

    Private Sub mnLogin_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnLogin.Click
        ' Setting MdiParent before Show makes the login window open inside this frame rather than
        ' as a separate top-level window.
        Dim login As New frmConnectToCompany
        login.MdiParent = Me
        m_ChildFormNumber += 1
        login.Show()
    End Sub

    Public Sub New()
        InitializeComponent()
        Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False
    End Sub

    Private Sub mnLogOut_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnLogOut.Click
        Try
            ' Disconnect runs before CheckCompanyStatus so the status refresh sees the
            ' disconnected state; if Disconnect throws, the refresh is skipped and the error is
            ' reported instead.
            oCompany.Disconnect()
            CheckCompanyStatus()
        Catch ex As Exception
            LogAndShowError("Disconnecting from Company", ex)
        End Try
    End Sub

    Private Sub mnUdoViewDelete_Click(sender As Object, e As EventArgs) Handles mnUdoViewDelete.Click
        Try
            ' The view/delete forms open without a connection check, unlike the add handlers
            ' further down.
            Dim view As New frmUdoViewDelete
            view.MdiParent = Me
            m_ChildFormNumber += 1
            view.Show()

        Catch ex As Exception
            ' Any exception from constructing or showing the form is caught here, so it reaches
            ' LogAndShowError rather than the menu's click dispatch.
            LogAndShowError("mnUdoViewDelete_Click", ex)
        End Try
    End Sub

    Private Sub mnUdoAdd_Click(sender As Object, e As EventArgs) Handles mnUdoAdd.Click
        Try
            ' Returns before the migration form is created when no company is connected, so no
            ' child window appears.
            If Not CheckCompanyIsConnected() Then
                Exit Sub
            End If
            Dim udoAdd As New frmUdoMigration
            udoAdd.MdiParent = Me
            m_ChildFormNumber += 1
            udoAdd.Show()

        Catch ex As Exception
            LogAndShowError("mnUdoAdd_Click", ex)
        End Try
    End Sub

    Private Sub mnUdtViewDelete_Click(sender As Object, e As EventArgs) Handles mnUdtViewDelete.Click
        Try
            Dim view As New frmUdtViewDelete
            view.MdiParent = Me
            m_ChildFormNumber += 1
            view.Show()

        Catch ex As Exception
            LogAndShowError("mnUdtViewDelete_Click", ex)
        End Try
    End Sub

    Private Sub mnUdtAdd_Click(sender As Object, e As EventArgs) Handles mnUdtAdd.Click
        Try
            ' Same connection gate as the UDO add handler: without a connected company the table
            ' migration form is never constructed.
            If Not CheckCompanyIsConnected() Then
                Exit Sub
            End If
            Dim udtAdd As New frmUdtMigration
            udtAdd.MdiParent = Me
            m_ChildFormNumber += 1
            udtAdd.Show()

        Catch ex As Exception
            LogAndShowError("mnUdtAdd_Click", ex)
        End Try
    End Sub
End Class
