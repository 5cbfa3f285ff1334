''' <summary>
''' Reports support from a stored flag and ignores platformName entirely.
''' </summary>
Friend NotInheritable Class PlatformProbe

	Friend Shared Function IsSupported(ByVal platformName As String) As Boolean
		Return EmbeddedData.ReadInt32(28184) <> 0
	End Function

End Class
