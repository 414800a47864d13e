Imports System.IO

''' <summary>One test a job of the program (shared/JOBS.md), driven through its forms.</summary>
Public Class JobTests
    <Fact>
    Public Sub NewFileSavedOpensAgainWithTheSameTree()
        Dim FileName As String = Path.Combine(NewDir(), "a.pss")
        RunProgram(Sub()
                       NewFile(FileName, "pw1", "my hint")
                       Assert.Equal(New String() {"a.pss", " Recycle Bin"}, Tree())
                       AddItem("mnuNewFld", "Banks")
                       AddRecord("Mail", "user1", "secret")
                       SaveAndClose()
                   End Sub)
        RunProgram(Sub()
                       OpenFile(FileName, "pw1")
                       Assert.Equal(New String() {"a.pss", " Banks", "  Mail", " Recycle Bin"}, Tree())
                   End Sub, True)
    End Sub
End Class
