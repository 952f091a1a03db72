' Stand-in for the IVI driver interop assembly, which can't be had here: only what Module2 calls.
Namespace Ivi.Driver.Interop

    Public Interface IIviDriver
        ReadOnly Property Utility As IIviDriverUtility
    End Interface

    Public Interface IIviDriverUtility
        Sub ErrorQuery(ByRef ErrorCode As Integer, ByRef ErrorMessage As String)
    End Interface

End Namespace
