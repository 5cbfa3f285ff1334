' Wraps an Epc RfidReader behind a license check and turns its tag reports into lists of RFIDTag.
' The constructor validates the license, then creates the reader and subscribes to its events.
' Every public operation checks the flag set there and throws UnauthorizedAccessException when it
' is False; otherwise it passes the call to the reader.
Imports Epc
Imports System
Imports System.Collections.Generic

Namespace Global.RenleTro
	Public Class MC3190Reader

		Private connector As RfidReader
		Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
		Public Event TagsRead As TagsReadDelegate
		Private connected As Boolean

		Public Sub New()

			connected = EmbeddedData.ReadInt32(1880) <> 0

			' connected reflects license validity, not the reader link; link changes arrive
			' through ConnectionStatusChanged instead.
			connected = LicenseManager.IsLicenseValid()

			If Not connected Then
				' The activation file is written before the exception, so a rejected construction
				' still leaves it behind.
				Dim activationSaved As Boolean = LicenseManager.SaveActivationFile()
				Throw New UnauthorizedAccessException(StringResources.ReadString(2357))
			End If

			connector = New RfidReader(StringResources.ReadString(2382))
			AddHandler connector.ConnectionChanged, AddressOf HandleConnectorConnectionLost
			AddHandler connector.StatusChanged, AddressOf HandleConnectorConnectionFatalStop
			AddHandler connector.TagsRead, AddressOf HandleConnectorTagsRead

		End Sub

		Public Sub Start()

			If connected Then

				connector.Start()

			Else

				Throw New UnauthorizedAccessException(StringResources.ReadString(2357))

			End If

		End Sub

		Public Sub Shutdown()

			If connected Then

				' The Boolean from Stop is discarded, so Shutdown gives callers no sign of
				' success.
				Dim stopped As Boolean = connector.Stop(EmbeddedData.ReadInt32(1864))

			Else

				Throw New UnauthorizedAccessException(StringResources.ReadString(2357))

			End If

		End Sub

		Public Sub StartInventory()

			If connected Then

				connector.QueueInventoryStart()

			Else

				Throw New UnauthorizedAccessException(StringResources.ReadString(2357))

			End If

		End Sub

		Public Function StopInventory() As Boolean

			If connected Then

				' No stop request is queued here; the result is simply what WaitForRead returns
				' for the stored argument.
				Return connector.WaitForRead(EmbeddedData.ReadInt32(1872))

			Else

				Throw New UnauthorizedAccessException(StringResources.ReadString(2357))

			End If

		End Function

		Public Sub ClearAntennas()

			If connected Then

				connector.ClearSamples()

			Else

				Throw New UnauthorizedAccessException(StringResources.ReadString(2357))

			End If

		End Sub

		Public Sub SetAntenna(ByVal AntennaId As Integer, ByVal TxPower_dBm As Double)

			If connected Then

				' The third argument comes from EmbeddedData, so callers choose only the antenna
				' and the power in dBm.
				connector.SetSample(AntennaId, TxPower_dBm, EmbeddedData.ReadInt32(1876))

			Else

				Throw New UnauthorizedAccessException(StringResources.ReadString(2357))

			End If
		End Sub

		''' <summary>
		''' Forwards both connect and disconnect states unchanged, despite the handler's name.
		''' </summary>
		Private Sub HandleConnectorConnectionLost(ByVal IsConnected As Boolean)

			RaiseEvent ConnectionStatusChanged(IsConnected)

		End Sub


		''' <summary>
		''' StatusChanged is subscribed, but its events are deliberately dropped here.
		''' </summary>
		Private Sub HandleConnectorConnectionFatalStop()

		End Sub

		Private Sub HandleConnectorTagsRead(ByVal sender As RfidReader, ByVal e As List(Of RfidReader.TagInfo))

			' A Nothing list raises no event, while an empty list raises TagsRead with an empty
			' list.
			If Not e Is Nothing Then

				Dim l As New List(Of RFIDTag)

				For Each item In e

					Dim t As New RFIDTag()
					t.AntennaId = item.Antenna
					t.RSSI = item.Rssi
					' A tag whose TagId is Nothing is still added, with TagId left at its default.
					If Not item.TagId Is Nothing Then
						' Calvenex96Tag and CalvenexEmployeeTag report only their body. Every other tag type
						' uses its display string.
						If TypeOf item.TagId Is Calvenex96Tag Then
							t.TagId = CType(item.TagId, Calvenex96Tag).GetBody()
						ElseIf TypeOf item.TagId Is CalvenexEmployeeTag Then
							t.TagId = CType(item.TagId, CalvenexEmployeeTag).GetBody()
						Else
							t.TagId = item.TagId.ToDisplayString()
						End If
					End If

					l.Add(t)
				Next

				RaiseEvent TagsRead(l)

			End If

		End Sub

		Public Delegate Sub ConnectionStatusChangedDelegate(ByVal IsConnected As Boolean)
		Public Delegate Sub TagsReadDelegate(ByVal TagList As List(Of RFIDTag))

	End Class

End Namespace
