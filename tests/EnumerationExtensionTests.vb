''' <summary>
''' Checks that EnumerationExtension, given an enum type, yields one EnumerationMember per value, in
''' the order Short, Medium, Long, each with its description and boxed value. It also checks that
''' the constructor throws ArgumentException for a type that is not an enum.
''' </summary>
Public Class EnumerationExtensionTests

    <Fact>
    Public Sub BufferSizesAreListedInOrderWithTheirValues()
        Dim members = CType(New EnumerationExtension(GetType(AudioLoopThru.BufferSizeEnum)).ProvideValue(Nothing), EnumerationExtension.EnumerationMember())
        Assert.Equal({"Short", "Medium", "Long"}, members.Select(Function(m) m.Description))
        Assert.Equal(New Object() {AudioLoopThru.BufferSizeEnum.Short, AudioLoopThru.BufferSizeEnum.Medium, AudioLoopThru.BufferSizeEnum.Long}, members.Select(Function(m) m.Value))
    End Sub

    <Fact>
    Public Sub ATypeThatIsNotAnEnumIsRefused()
        Assert.Throws(Of ArgumentException)(Function() New EnumerationExtension(GetType(String)))
    End Sub

End Class
