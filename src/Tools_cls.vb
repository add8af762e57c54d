Public Class Tools_cls

    Public Shared ProcessMonitorStartTime As DateTime

    ''' <summary>
    ''' text padded on the right with fillChar, or cut, to exactly length characters.
    ''' </summary>
    Public Shared Function StringFixLen(text As String, length As Integer, fillChar As Char) As String
        Return If(text, "").PadRight(length, fillChar).Substring(0, length)
    End Function

End Class
