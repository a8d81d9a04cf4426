' Stand-in for one member of Visual Basic's run-time, Interaction.MsgBox. Under Mono, Windows
' Forms crashes when two threads show a message box at once, as the Parallel.For workers in
' modFront and PDI do. This module sits in the program's root namespace, so the unchanged MsgBox
' calls bind to it ahead of Microsoft.VisualBasic's; it hands each call on to the real MsgBox,
' one at a time, under one lock.
Module MsgBoxStandIn
    Private ReadOnly objBoxLock As New Object

    Public Function MsgBox(ByVal Prompt As Object, Optional ByVal Buttons As MsgBoxStyle = MsgBoxStyle.OkOnly) As MsgBoxResult
        SyncLock objBoxLock
            Return Microsoft.VisualBasic.Interaction.MsgBox(Prompt, Buttons)
        End SyncLock
    End Function
End Module
