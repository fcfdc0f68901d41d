' Global helpers of the add-on (imported by modSDOne.InstallUsersDepartmentsItemGroups.vb).
Module modGlobal

    ''' <summary>
    ''' The add-on's message box: once the client is connected the question is asked in the client's
    ''' own message box (first button = Oui/OK), before that in a Windows message box.
    ''' </summary>
    Public Function MsgBox(ByVal Prompt As Object, Optional ByVal Buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal Title As Object = Nothing) As MsgBoxResult
        If SBOapp Is Nothing Then Return Interaction.MsgBox(Prompt, Buttons, Title)
        Select Case Buttons And &H7
            Case MsgBoxStyle.YesNo, MsgBoxStyle.YesNoCancel
                Return If(SBOapp.MessageBox(CStr(Prompt), 1, "Oui", "Non") = 1, MsgBoxResult.Yes, MsgBoxResult.No)
            Case MsgBoxStyle.OkCancel
                Return If(SBOapp.MessageBox(CStr(Prompt), 1, "OK", "Annuler") = 1, MsgBoxResult.Ok, MsgBoxResult.Cancel)
            Case Else
                SBOapp.MessageBox(CStr(Prompt))
                Return MsgBoxResult.Ok
        End Select
    End Function
End Module
