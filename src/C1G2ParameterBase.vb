''' <summary>
''' Abstract WideElement base whose constructors either do nothing or deserialize immediately from a
''' reader.
''' </summary>
Friend MustInherit Class C1G2ParameterBase
    Inherits WideElement

    Protected Sub New()
        MyBase.New()
    End Sub

    Protected Sub New(ByVal reader As BigEndianReader)
        MyBase.New()
        Deserialize(reader)
    End Sub

End Class ' C1G2ParameterBase
