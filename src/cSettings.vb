''' <summary>
''' The program's settings, kept as name=value lines in a plain file in the program's folder.
''' </summary>
Public Class cSettings
    Private FileName As String
    Private Items As New Generic.Dictionary(Of String, cSetting)

    Public Sub New(ByVal FileName As String)
        Me.FileName = FileName
        If Not IO.File.Exists(FileName) Then Exit Sub
        For Each Line As String In IO.File.ReadAllLines(FileName)
            Dim i As Integer = InStr(Line, "=")
            If i > 0 Then Items(Left(Line, i - 1)) = New cSetting(Mid(Line, i + 1))
        Next
    End Sub

    ''' <summary>
    ''' The setting of that name, made with the default value when there is none.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Name As String, ByVal DefaultValue As Object) As cSetting
        Get
            If Not Items.ContainsKey(Name) Then Items(Name) = New cSetting(DefaultValue)
            Return Items(Name)
        End Get
    End Property

    Public Sub Save()
        Dim Lines As New Generic.List(Of String)
        For Each Pair As Generic.KeyValuePair(Of String, cSetting) In Items
            If Not Pair.Value.Value Is Nothing Then Lines.Add(Pair.Key & "=" & CStr(Pair.Value.Value))
        Next
        IO.File.WriteAllLines(FileName, Lines.ToArray())
    End Sub
End Class

Public Class cSetting
    Public Value As Object

    Public Sub New(ByVal Value As Object)
        Me.Value = Value
    End Sub
End Class
