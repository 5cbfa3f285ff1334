''' <summary>
''' Abstract WideElement base whose constructors either do nothing or immediately deserialize from a
''' BigEndianReader.
''' </summary>
Friend MustInherit Class ParameterRecordBase
    Inherits WideElement

    Protected Sub New()
        MyBase.New()
    End Sub

    Protected Sub New(ByVal reader As BigEndianReader)
        MyBase.New()
        Deserialize(reader)
    End Sub

End Class ' ParameterRecordBase
