' STAND-IN for hidden strings: the l class keeps strings out of sight behind member names. None is
' decoded here. Each member is a fixed token of its own.
Public Class l
    Public Class _ln
        Public Const DriveIDa As String = "[l._ln.DriveIDa]"
        Public Const DriveIDb As String = "[l._ln.DriveIDb]"
        Public Const ASCII As String = "[l._ln.ASCII]"
        Public Const jNFirstCache As String = "[l._ln.jNFirstCache]"
    End Class
    Public Class _VBStrings
        Public Const _19 As String = "[l._VBStrings._19]"
    End Class
End Class
