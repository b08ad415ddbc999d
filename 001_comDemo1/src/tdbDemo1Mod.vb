' Starts the program by gating on a login dialog, showing the main form modally, then clearing the
' shared session field and ending; also holds a case-insensitive membership test and an
' error-number normalizer.
Option Strict Off
Option Explicit On
Module tdbDemo1Mod

    Public g_pSession As TRIPCOMLib.TdbSession
    Public Sub Main()
        ' A failed login ends the program before the main form opens.
        If Not frmLogin.Login Then End
        Call frmMain.ShowDialog()
        g_pSession = Nothing
        End
    End Sub
    Function InSet(ByRef Item As Object, ByVal ParamArray items() As Object) As Boolean
        Dim i As Short

        For i = LBound(items) To UBound(items)
            ' Case is ignored only when both values are strings, so InSet("abc", "ABC") is True;
            ' other pairs use plain equality.
            If VarType(Item) = VarType(items(i)) And VarType(Item) = VariantType.String Then
                If StrComp(Item, items(i), CompareMethod.Text) = 0 Then
                    InSet = True
                    Exit Function
                End If
            ElseIf Item = items(i) Then
                InSet = True
                Exit Function
            End If
        Next i

        InSet = False
    End Function

    Public Function GetErrCode() As Integer
        If Err.Number > -100000 Then
            GetErrCode = Err.Number
        Else
            ' Takes off vbObjectError, so vbObjectError + 1 becomes 1; numbers above -100000 pass
            ' through unchanged.
            GetErrCode = Err.Number - vbObjectError
        End If
    End Function
End Module
