Imports Microsoft.VisualBasic

''' <summary>
''' Keeps cProvdr items under keys "1", "2" and so on, so position and key agree.
''' </summary>
Friend Class cProvdrs
    Private m_colcProvdrs As New Collection

    Public Sub Add(ByVal cprItem As cProvdr)
        m_colcProvdrs.Add(cprItem, CStr(Me.Count + 1&))
    End Sub

    Default Public ReadOnly Property Item(ByVal varIndex As Object) As cProvdr
        Get
            ' A failed lookup skips the Return, so the getter yields Nothing.
            On Error Resume Next

            Return DirectCast(m_colcProvdrs.Item(varIndex), cProvdr)
        End Get
    End Property

    Public ReadOnly Property Count() As Long
        Get
            Return m_colcProvdrs.Count()
        End Get
    End Property

    Public Sub Clear()
        m_colcProvdrs = New Collection
    End Sub
End Class
