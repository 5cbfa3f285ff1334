''' <summary>
''' Three abstract WideElement bases, each adding only protected constructors: an empty one, and one
''' that fills the object at once by handing the reader to Deserialize.
''' </summary>
Friend MustInherit Class ParameterBase2
	Inherits WideElement

	Protected Sub New()
	End Sub

	Protected Sub New(ByVal backing As BigEndianReader)
		Deserialize(backing)
	End Sub
End Class


Friend MustInherit Class FieldBase
	Inherits WideElement

	Protected Sub New()
	End Sub

	Protected Sub New(ByVal backing As BigEndianReader)
		Deserialize(backing)
	End Sub
End Class


Friend MustInherit Class RecordBase
	Inherits WideElement

	Protected Sub New()
	End Sub

	Protected Sub New(ByVal backing As BigEndianReader)
		Deserialize(backing)
	End Sub
End Class
