' STAND-IN for hidden strings: the code keeps its own strings out of sight behind numeric ids.
' None is decoded here. Each id gives a fixed token of its own, the same on every call, so what is
' written and read back under one id stays consistent.
Public Module StringTable
    Public Function Lookup(ByVal id As Integer) As String
        Return "[" & id & "]"
    End Function
End Module
