Imports System.IO

''' <summary>One test a job of the program (shared/JOBS.md), driven through its forms.</summary>
Public Class JobTests
    <Fact>
    Public Sub NewFileSavedOpensAtOnceFromTheCommandLineWithTheSameTree()
        Dim FileName As String = Path.Combine(NewDir(), "a.pss")
        RunProgram(Sub()
                       NewFile(FileName, "pw1", "my hint")
                       Assert.Equal(New String() {"a.pss", " Recycle Bin"}, Tree())
                       AddItem("mnuNewFld", "Banks")
                       AddRecord("Mail", "user1", "secret")
                       SaveAndClose()
                   End Sub)
        ' True keeps the settings written by the first run, and the file name goes to Sub Main as
        ' its command line.
        RunProgram(Sub()
                       Login("pw1")
                       WaitActive(Of frmMain)()
                       ' Tree gives one leading space per level, so "  Mail" shows the record was
                       ' saved inside Banks.
                       Assert.Equal(New String() {"a.pss", " Banks", "  Mail", " Recycle Bin"}, Tree())
                   End Sub, True, New String() {FileName})
    End Sub

    <Fact>
    Public Sub MissingFileOnTheCommandLineSaysSoAndBrowseAsksAgain()
        ' NewDir makes a new, empty folder, so this file never exists.
        Dim FileName As String = Path.Combine(NewDir(), "gone.pss")
        RunProgram(Sub()
                       ' The script starts only once a window is active, so the start-up box has
                       ' already been answered with the default OK.
                       Assert.Equal(New String() {"No such file."}, Messages.ToArray())
                       Click(WaitActive(Of frmOpenRecent)(), "cmdBrowse")
                       ' No GiveFile was queued, so the harness cancels the file dialog, and no
                       ' further message box appears.
                       Assert.Equal(1, Messages.Count)
                   End Sub, False, New String() {FileName})
    End Sub
End Class
