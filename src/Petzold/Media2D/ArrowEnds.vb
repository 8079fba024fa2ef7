' These are flags for which line ends are marked; Both equals Start Or End.
Namespace Petzold.Media2D

    <Flags()>
    Public Enum ArrowEnds
        None = 0
        Start = 1
        [End] = 2
        Both = 3
    End Enum

End Namespace
