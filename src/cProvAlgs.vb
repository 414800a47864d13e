Imports Microsoft.VisualBasic

''' <summary>
''' Wraps a Collection of cProvAlg whose keys are "1", "2" and so on, so a numeric index and a
''' string key reach the same item.
''' </summary>
Friend Class cProvAlgs
    Private m_colcProvAlgs As New Collection

    Public Sub Add(ByVal cprItem As cProvAlg)
        ' The key is the new item's 1-based position, which stays true while items are only added
        ' or all cleared.
        m_colcProvAlgs.Add(cprItem, CStr(Me.Count + 1&))
    End Sub

    Default Public ReadOnly Property Item(ByVal varIndex As Object) As cProvAlg
        Get
            Dim cpr As cProvAlg = Nothing
            ' A missing index or key raises an error that is skipped here, so Item returns Nothing
            ' instead of failing.
            On Error Resume Next
            cpr = DirectCast(m_colcProvAlgs.Item(varIndex), cProvAlg)
            On Error GoTo 0

            Return cpr
        End Get
    End Property

#Region "Public Interface"

    ''' <summary>
    ''' Returns False for an empty collection or when Item finds nothing for varIndex.
    ''' </summary>
    Public Function Exists(ByVal varIndex As Object) As Boolean
        Dim cpr As cProvAlg = Nothing

        If Me.Count > 0 Then
            On Error Resume Next
            cpr = Me.Item(varIndex)
            On Error GoTo 0
        End If

        Return (Not cpr Is Nothing)
    End Function

    Public ReadOnly Property Count() As Long
        Get
            Return m_colcProvAlgs.Count()
        End Get
    End Property

    Public Sub Clear()
        m_colcProvAlgs = New Collection
    End Sub

#End Region
End Class
