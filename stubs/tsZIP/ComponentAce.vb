' Small compile-level stand-in for the commercial zip component's types that the progress handler
' in src/Sellador.vb names (ComponentAce.Compression.Archiver). Only what that handler and tsZIP use:
' the progress delegate and one value each of the operation and phase enums (tsZIP's extraction).
Namespace ComponentAce.Compression.Archiver

    ''' <summary>The operation being reported.</summary>
    Public Enum ProcessOperation
        Extract
    End Enum

    ''' <summary>The phase of the operation being reported.</summary>
    Public Enum ProgressPhase
        Process
    End Enum

    Public MustInherit Class BaseArchiver
        ''' <summary>Overall progress (percent) of an operation; setting Cancel stops it.</summary>
        Public Delegate Sub OnOverallProgressDelegate(sender As Object, progress As Double, timeElapsed As TimeSpan, timeLeft As TimeSpan,
                                                      operation As ProcessOperation, progressPhase As ProgressPhase, ByRef cancel As Boolean)
    End Class

End Namespace
