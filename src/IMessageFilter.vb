''' <summary>
''' Contract to pre-filter a by-reference Windows CE message, returning a Boolean.
''' </summary>
Public Interface IMessageFilter
    Overloads Function PreFilterMessage(ByRef m As Microsoft.WindowsCE.Forms.Message, Optional ByVal Y As Integer = 0, Optional ByVal X As Integer = 0) As Boolean
End Interface
