Namespace Global.RenleTro
	''' <summary>
	''' One tag as MC3190Reader reports it in TagsRead.
	''' </summary>
	Public Class RFIDTag
		Public TagId As String
		Public AntennaId As Integer
		Public RSSI As Integer
	End Class
End Namespace
