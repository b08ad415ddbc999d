Imports TRIPCOMLib

Friend Class frmMain

    Private Declare Ansi Function TdbVersion Lib "tdb" (ByVal hTdb As Integer, ByVal lpcBaseVers As System.Text.StringBuilder, ByVal shMaxLenBaseVers As Short) As Integer

    Private Sub frmMain_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim sVersion As String

        ' Just making sure we are connected.
        If g_pSession Is Nothing Then
            ' If not, unload this form.
            Me.Close()
            ' Close does not end this handler, so return before g_pSession is used.
            Exit Sub
        End If

        ' Display the version information for the database.
        ' This code will display the version number of the TRIP
        ' library.
        Dim sbVersion As New System.Text.StringBuilder(33)
        ' The buffer holds 33 characters and the same length is passed, so the library
        ' has that much room to write into.
        Call TdbVersion(g_pSession.hTdb, sbVersion, 33)
        ' The text comes back up to the first NUL.
        sVersion = sbVersion.ToString()
        lblVersion.Text = "Connected to TRIP"
        If Len(sVersion) > 0 Then lblVersion.Text = lblVersion.Text & " v" & sVersion

        ' Clear the list of search results.
        gridSearch.Items.Clear()

    End Sub

    Public Sub mnuFileExit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFileExit.Click

        ' To exit this demo, simply close this form.
        Me.Close()

    End Sub

    Public Sub mnuFileFind_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFileFind.Click
        ' Open the database called ALICE, then search the database
        ' for whatever the user has entered in the Search Condition
        ' box.
        On Error GoTo C_GoFind_Error
        Dim pDB As TRIPCOMLib.Database
        Dim i As Integer
        Dim pRecord As TRIPCOMLib.Record
        Dim pSearch As TRIPCOMLib.Search
        Dim pItem As System.Windows.Forms.ListViewItem

        ' Open the database.
        pDB = g_pSession.Database("ALICE")
        pDB.Open(0)

        g_pSession.Find(0, txtCondition.Text)
        gridSearch.Items.Clear()
        If g_pSession.Hits Then
            pSearch = g_pSession.Search(0)

            For i = 1 To pSearch.RecordCount
                pRecord = pSearch.Record(i)

                ' Note: Records in TRIP are indexed, beginning with 1.
                pItem = New System.Windows.Forms.ListViewItem(pRecord.RID.ToString)
                pItem.SubItems.Add(pRecord.Field("CHAPTER").Value)
                gridSearch.Items.Add(pItem)

                ' Free each record once its RID and chapter are copied.
                pRecord.Free()
                pRecord = Nothing
            Next

            pSearch = Nothing
        End If

        pDB = Nothing

        Exit Sub
' Shows the session's last return code and message, which fit only if the failing step was a TRIP
' call.
C_GoFind_Error:

        ' Show the error and exit this subroutine.
        MsgBox("Error #" & g_pSession.Tdbrc & ": " & g_pSession.TdbErrorMsg, MsgBoxStyle.Exclamation, "Error")
        Exit Sub

    End Sub

    Private Sub txtCondition_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtCondition.KeyPress
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        If KeyAscii = System.Windows.Forms.Keys.Return Then
            mnuFileFind_Click(mnuFileFind, New System.EventArgs())
        End If
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub
End Class
