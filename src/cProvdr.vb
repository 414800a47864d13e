''' <summary>
''' Holds one provider's name, type and list of algorithms. The two default Algs properties forward
''' an Integer position (1-based) or a String key to cProvAlgs.Item, so a missing entry yields
''' Nothing. The constructor creates the list and mAlgs recreates it when it was set to Nothing.
''' GetAvailableProviders fills the list through mAlgs, and SaveLastCryptInfo reads it.
''' </summary>
Friend Class cProvdr
    Private m_strProvName As String
    Private m_lonProvType As Long
    Private mvarAlgs As cProvAlgs 'local copy
    Default Public ReadOnly Property Algs(ByVal vData As String) As cProvAlg
        Get
            Algs = mvarAlgs.Item(vData)
        End Get
    End Property
    Default Public ReadOnly Property Algs(ByVal vData As Integer) As cProvAlg
        Get
            Algs = mvarAlgs.Item(vData)
        End Get
    End Property
    Public Property mAlgs() As cProvAlgs
        Get
            If mvarAlgs Is Nothing Then
                mvarAlgs = New cProvAlgs
            End If
            Return mvarAlgs
        End Get
        Set(ByVal vData As cProvAlgs)
            mvarAlgs = vData
        End Set

    End Property
    Public Property ProvType() As Long
        Get
            Return m_lonProvType
        End Get
        Set(ByVal Value As Long)
            m_lonProvType = Value
        End Set
    End Property

    Public Property ProvName() As String
        Get
            Return m_strProvName
        End Get
        Set(ByVal Value As String)
            m_strProvName = Value
        End Set
    End Property

    Public Sub New()
        mvarAlgs = New cProvAlgs
    End Sub

End Class
