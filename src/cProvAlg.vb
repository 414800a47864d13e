''' <summary>
''' Holds one algorithm entry as GetAlgs records it: the provider's numeric ID, its name, a category
''' text taken from the ID's class bits, and its key length in bits. SaveLastCryptInfo reads ID,
''' aName and Bits to describe the algorithms of the last decrypted file.
''' </summary>
Friend Class cProvAlg

    Private m_lonID As Long
    Private m_straType As String
    Private m_straName As String
    Private m_lonBits As Long

    Public Property Bits() As Long
        Get
            Return m_lonBits
        End Get
        Set(ByVal Value As Long)
            m_lonBits = Value
        End Set
    End Property

    Public Property aName() As String
        Get
            Return m_straName
        End Get
        Set(ByVal Value As String)
            m_straName = Value
        End Set
    End Property

    Public Property aType() As String
        Get
            Return m_straType
        End Get
        Set(ByVal Value As String)
            m_straType = Value
        End Set
    End Property

    Public Property ID() As Long
        Get
            Return m_lonID
        End Get
        Set(ByVal Value As Long)
            m_lonID = Value
        End Set
    End Property
End Class
