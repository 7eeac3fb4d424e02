Module Proc

    ''' <summary>A number as text with a dot and no padding.</summary>
    Public Function TStr(ByVal x As Double) As String
        TStr = Trim(Str(x))
    End Function

End Module
