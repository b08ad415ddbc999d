' The jobs of the demo through its own forms and module, with the TRIPCOMLib and tdb stand-ins.
Public Class DemoTests

    ''' <summary>
    ''' Calls the OK handler directly, so no dialog is shown; a refused logon never sets
    ''' DialogResult, so this assertion fails.
    ''' </summary>
    Private Shared Sub LogOn()
        Dim login As New frmLogin
        login.txtUserName.Text = "demo"
        login.txtPassword.Text = "demo"
        login.cmdOK_Click(login.cmdOK, EventArgs.Empty)
        Assert.Equal(System.Windows.Forms.DialogResult.OK, login.DialogResult)
    End Sub

    <Fact>
    Public Sub LogonThroughTheLogonFormSetsTheSession()
        ' Cleared first so the check below proves this logon set the session, not an earlier test.
        g_pSession = Nothing
        LogOn()
        Assert.NotNull(g_pSession)
        ' Login raises a shared counter from zero before taking it as the handle, so a logged-on
        ' session's handle is at least 1.
        Assert.NotEqual(0, g_pSession.hTdb)
    End Sub

    <Fact>
    Public Sub MainFormShowsTheLibraryVersionSearchesAndExits()
        LogOn()
        Dim main As New frmMain
        main.Show()
        Assert.Equal("Connected to TRIP v1.0-stub", main.lblVersion.Text)

        main.txtCondition.Text = "FIND rabbit"
        main.mnuFileFind_Click(main.mnuFileFind, EventArgs.Empty)
        Dim rows As New List(Of String)
        For Each item As System.Windows.Forms.ListViewItem In main.gridSearch.Items
            rows.Add(item.Text & "|" & item.SubItems(1).Text)
        Next
        ' Open sorts rows by RID and FindAll keeps that order, so hits come back in RID order.
        Assert.Equal(New String() {"1|Down the Rabbit-Hole", "4|The Rabbit Sends in a Little Bill", "11|Who Stole the Tarts?"}, rows)

        ' A search with no hits must not leave the previous hits shown.
        main.txtCondition.Text = "FIND rabbit AND zebra"
        ' Four tokens, an even count with AND in second place, so Find accepts the syntax.
        main.mnuFileFind_Click(main.mnuFileFind, EventArgs.Empty)
        Assert.Equal(0, main.gridSearch.Items.Count)

        main.mnuFileExit_Click(main.mnuFileExit, EventArgs.Empty)
        Assert.True(main.IsDisposed)
    End Sub

    <Fact>
    Public Sub GetErrCodeTurnsAServerErrorBackIntoItsCode()
        ' Lets each Err.Raise return here with Err still holding the raised number.
        On Error Resume Next
        Err.Raise(vbObjectError + 31)
        Assert.Equal(31, GetErrCode())
        Err.Raise(53)
        Assert.Equal(53, GetErrCode())
    End Sub
End Class
