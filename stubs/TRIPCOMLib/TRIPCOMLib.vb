' Stand-in for TRIPCOMLib, the COM client library of the text database server, which can't be
' had here. It holds only the members the demo calls. Accounts are read from accounts.txt
' (user <tab> password) and a database NAME from NAME.tdb (tab-separated, field names on the
' first line), both beside this assembly. A failure sets Tdbrc and TdbErrorMsg and raises
' the error vbObjectError + Tdbrc, as a COM server's error arrives.

Public Class TdbSession
    Private Const TDB_LOGON_REFUSED As Integer = 10
    Friend Const TDB_NO_SUCH_DATABASE As Integer = 20
    Private Const TDB_NO_OPEN_DATABASE As Integer = 21
    Private Const TDB_EMPTY_CONDITION As Integer = 30
    Private Const TDB_SYNTAX_ERROR As Integer = 31

    Private Shared s_LastHandle As Integer
    Private m_hTdb As Integer
    Private m_Tdbrc As Integer
    Private m_TdbErrorMsg As String = ""
    Friend OpenDatabase As Database
    Private m_Searches As New List(Of Search)

    Public ReadOnly Property hTdb As Integer
        Get
            Return m_hTdb
        End Get
    End Property

    Public ReadOnly Property Tdbrc As Integer
        Get
            Return m_Tdbrc
        End Get
    End Property

    Public ReadOnly Property TdbErrorMsg As String
        Get
            Return m_TdbErrorMsg
        End Get
    End Property

    ' Number of records found by the last Find.
    Public ReadOnly Property Hits As Integer
        Get
            If m_Searches.Count = 0 Then Return 0
            Return m_Searches(m_Searches.Count - 1).RecordCount
        End Get
    End Property

    Friend Shared Function DataFile(ByVal FileName As String) As String
        Return Path.Combine(Path.GetDirectoryName(GetType(TdbSession).Assembly.Location), FileName)
    End Function

    Friend Sub Fail(ByVal rc As Integer, ByVal Message As String)
        m_Tdbrc = rc
        m_TdbErrorMsg = Message
        Err.Raise(vbObjectError + rc, "TRIPCOMLib", Message)
    End Sub

    ' The user name is matched with case ignored, the password exactly.
    Public Sub Login(ByVal UserName As String, ByVal Password As String)
        For Each sLine As String In File.ReadAllLines(DataFile("accounts.txt"))
            Dim sAccount() As String = sLine.Split(vbTab)
            If sAccount.Length = 2 AndAlso StrComp(sAccount(0), UserName, CompareMethod.Text) = 0 AndAlso sAccount(1) = Password Then
                s_LastHandle += 1
                m_hTdb = s_LastHandle
                Exit Sub
            End If
        Next
        Fail(TDB_LOGON_REFUSED, "Unknown user or wrong password")
    End Sub

    Public Function Database(ByVal Name As String) As Database
        Return New Database(Me, Name)
    End Function

    ' Runs a CCL command "FIND word [AND word]..." over the open database: a record is a hit when
    ' each word stands as a whole word in one of its fields, case ignored. Options: none are
    ' defined, pass 0.
    Public Sub Find(ByVal Options As Integer, ByVal Condition As String)
        If OpenDatabase Is Nothing Then Fail(TDB_NO_OPEN_DATABASE, "No database is open")
        Dim sTokens() As String = Condition.Split(New Char() {" "c, vbTab}, StringSplitOptions.RemoveEmptyEntries)
        If sTokens.Length = 0 Then Fail(TDB_EMPTY_CONDITION, "The search condition is empty")

        Dim bValid As Boolean = sTokens.Length Mod 2 = 0 AndAlso StrComp(sTokens(0), "FIND", CompareMethod.Text) = 0
        Dim sWords As New List(Of String)
        For i As Integer = 1 To sTokens.Length - 1 Step 2
            If Not Text.RegularExpressions.Regex.IsMatch(sTokens(i), "^\w+$") Then bValid = False
            If i > 1 AndAlso StrComp(sTokens(i - 1), "AND", CompareMethod.Text) <> 0 Then bValid = False
            sWords.Add(sTokens(i).ToUpperInvariant())
        Next
        If Not bValid Then Fail(TDB_SYNTAX_ERROR, "Syntax error in search condition: " & Condition)

        m_Searches.Add(New Search(OpenDatabase.Rows.FindAll(Function(row) sWords.TrueForAll(Function(word) HasWord(row, word)))))
    End Sub

    Private Shared Function HasWord(ByVal Row As Dictionary(Of String, String), ByVal Word As String) As Boolean
        For Each sValue As String In Row.Values
            For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(sValue, "\w+")
                If m.Value.ToUpperInvariant() = Word Then Return True
            Next
        Next
        Return False
    End Function

    ' Search number SearchNo of this session, counted from 1; 0 is the last one.
    Public Function Search(ByVal SearchNo As Integer) As Search
        If SearchNo = 0 Then SearchNo = m_Searches.Count
        Return m_Searches(SearchNo - 1)
    End Function
End Class

Public Class Database
    Private m_Session As TdbSession
    Private m_Name As String
    Friend Rows As List(Of Dictionary(Of String, String))

    Friend Sub New(ByVal Session As TdbSession, ByVal Name As String)
        m_Session = Session
        m_Name = Name
    End Sub

    ' Reads the records, in RID order, and makes this the session's open database. Mode: only
    ' reading is offered, pass 0.
    Public Sub Open(ByVal Mode As Integer)
        Dim sFile As String = TdbSession.DataFile(m_Name & ".tdb")
        If Not File.Exists(sFile) Then m_Session.Fail(TdbSession.TDB_NO_SUCH_DATABASE, "Database " & m_Name & " does not exist")

        Dim sLines() As String = File.ReadAllLines(sFile)
        Dim sFieldNames() As String = sLines(0).Split(vbTab)
        Rows = New List(Of Dictionary(Of String, String))
        For i As Integer = 1 To sLines.Length - 1
            If sLines(i).Trim() = "" Then Continue For
            Dim sValues() As String = sLines(i).Split(vbTab)
            Dim row As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For f As Integer = 0 To sFieldNames.Length - 1
                row(sFieldNames(f)) = If(f < sValues.Length, sValues(f), "")
            Next
            Rows.Add(row)
        Next
        Rows.Sort(Function(a, b) CInt(a("RID")).CompareTo(CInt(b("RID"))))
        m_Session.OpenDatabase = Me
    End Sub
End Class

Public Class Search
    Private m_Rows As List(Of Dictionary(Of String, String))

    Friend Sub New(ByVal Rows As List(Of Dictionary(Of String, String)))
        m_Rows = Rows
    End Sub

    Public ReadOnly Property RecordCount As Integer
        Get
            Return m_Rows.Count
        End Get
    End Property

    ' Records are counted from 1; each call gives a new Record, to be freed by the caller.
    Public Function Record(ByVal Index As Integer) As Record
        Return New Record(m_Rows(Index - 1))
    End Function
End Class

Public Class Record
    Private m_Row As Dictionary(Of String, String)

    Friend Sub New(ByVal Row As Dictionary(Of String, String))
        m_Row = Row
    End Sub

    Public ReadOnly Property RID As Integer
        Get
            Return CInt(m_Row("RID"))
        End Get
    End Property

    ' A field the record lacks is empty.
    Public Function Field(ByVal Name As String) As Field
        Dim sValue As String = ""
        m_Row.TryGetValue(Name, sValue)
        Return New Field(sValue)
    End Function

    ' Lets go of the record's data; the record can't be read after this.
    Public Sub Free()
        m_Row = Nothing
    End Sub
End Class

Public Class Field
    Private m_Value As String

    Friend Sub New(ByVal Value As String)
        m_Value = Value
    End Sub

    Public ReadOnly Property Value As String
        Get
            Return m_Value
        End Get
    End Property
End Class
