' Stand-in for the maker's GaldeLio.Multimedia5 library (not served): the peak levels of two channels, 0 to 100.
Namespace GaldeLio.Multimedia5

    Public Structure LevelsStructure
        Public Sub New(ByVal left As Single, ByVal right As Single)
            Me.Left = left
            Me.Right = right
        End Sub

        Public ReadOnly Property Left As Single
        Public ReadOnly Property Right As Single
    End Structure

End Namespace
