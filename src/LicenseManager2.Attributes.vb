Option Strict Off
Option Explicit On

Partial Public Class LicenseManager2

#Region "Property IsEncrypted"
	''' <summary>
	''' Validate2 runs first. Three EmbeddedData values are then read: a mask for Flags, the value
	''' the masked bits must equal, and the 1 or 0 that the match result is compared with. Whether a
	''' match means True therefore rests on that third value. The other Boolean flag getters below
	''' follow the same pattern.
	''' </summary>
	Public ReadOnly Property IsEncrypted() As Boolean
		Get
			Validate2()
			Return If((CInt(Me.Flags) And EmbeddedData.ReadInt32(24455)) = EmbeddedData.ReadInt32(24459), 1, 0) = EmbeddedData.ReadInt32(24463)
		End Get
	End Property


#End Region
#Region "Property FallbackValue"
	''' <summary>
	''' The getter calls Validate2, but the setter only checks IsInitialized. Without IsInitialized
	''' it throws InvalidOperationException with resource text 40016.
	''' </summary>
	Public Property FallbackValue() As Short
		Get
			Validate2()
			Return Me.Priority
		End Get
		Set(ByVal Value As Short)
			If Me.IsInitialized Then
				Me.Priority = Value
				' Priority is assigned before this test, so the test sees the new value. A value
				' at or below one bound, or equal to a second read value, ANDs a mask into Flags;
				' any other value ORs bits in. Flags thus follows the last Priority written.
				If Me.Priority <= EmbeddedData.ReadInt32(24467) OrElse Me.Priority = EmbeddedData.ReadInt32(24471) Then
					Me.Flags = CType(CInt(Me.Flags) And EmbeddedData.ReadInt32(24475), StatusFlags)
				Else
					Me.Flags = CType(CInt(Me.Flags) Or EmbeddedData.ReadInt32(24479), StatusFlags)
				End If
			Else
				Throw New System.InvalidOperationException(StringResources.ReadString(40016))
			End If
		End Set
	End Property

	''' <summary>
	''' Same flag test as IsEncrypted, with its own three read values.
	''' </summary>
	Public ReadOnly Property IsStreamed() As Boolean
		Get
			Validate2()
			Return If((CInt(Me.Flags) And EmbeddedData.ReadInt32(24483)) = EmbeddedData.ReadInt32(24487), 1, 0) = EmbeddedData.ReadInt32(24491)
		End Get
	End Property

#End Region
#Region "Property MinimumVersion"
	''' <summary>
	''' Same pattern as FallbackValue, applied to Generation.
	''' </summary>
	Public Property MinimumVersion() As Short
		Get
			Validate2()
			Return Me.Generation
		End Get
		Set(ByVal Value As Short)
			If Me.IsInitialized Then
				Me.Generation = Value
				If Me.Generation <= EmbeddedData.ReadInt32(24495) OrElse Me.Generation = EmbeddedData.ReadInt32(24499) Then
					Me.Flags = CType(CInt(Me.Flags) And EmbeddedData.ReadInt32(24503), StatusFlags)
				Else
					Me.Flags = CType(CInt(Me.Flags) Or EmbeddedData.ReadInt32(24507), StatusFlags)
				End If
			Else
				Throw New System.InvalidOperationException(StringResources.ReadString(40016))
			End If
		End Set
	End Property

	Public Property ExtensionTime() As Short
		Get
			Validate2()
			' DaysSinceFirstUse is returned only while this flag bit is set; otherwise a fixed
			' read value is returned. CShort throws OverflowException if the count is outside the
			' Short range.
			If (CInt(Me.Flags) And EmbeddedData.ReadInt32(24511)) <> 0 Then
				Return CShort(Me.Attempts.DaysSinceFirstUse)
			Else
				Return CShort(EmbeddedData.ReadInt32(24515))
			End If
		End Get
		Set(ByVal Value As Short)
			Validate2()
			' While the bit is clear, the assignment is dropped without an error.
			If (CInt(Me.Flags) And EmbeddedData.ReadInt32(24519)) <> 0 Then
				Me.Attempts.DaysSinceFirstUse = Value
			End If
		End Set
	End Property

	Public ReadOnly Property ReservedLength() As Short
		Get
			' For example, MinimumVersion 30 and ExtensionTime 12 give 18. With ExtensionTime 40
			' the result is -10, and if that is below the floor read next, the floor is returned
			' instead.
			Dim remaining As Short = CShort(Me.MinimumVersion - Me.ExtensionTime)
			If remaining < EmbeddedData.ReadInt32(24523) Then
				remaining = CShort(EmbeddedData.ReadInt32(24527))
			End If
			Return remaining
		End Get
	End Property

#End Region
#Region "Property IsEncoded"
	''' <summary>
	''' Same flag test as IsEncrypted.
	''' </summary>
	Public ReadOnly Property IsEncoded() As Boolean
		Get
			Validate2()
			Return If((CInt(Me.Flags) And EmbeddedData.ReadInt32(24531)) = EmbeddedData.ReadInt32(24535), 1, 0) = EmbeddedData.ReadInt32(24539)
		End Get
	End Property


#End Region
#Region "Property DiskStart"
	''' <summary>
	''' Same pattern as FallbackValue, applied to BuildNumber.
	''' </summary>
	Public Property DiskStart() As Short
		Get
			Validate2()
			Return Me.BuildNumber
		End Get
		Set(ByVal Value As Short)
			If Me.IsInitialized Then
				Me.BuildNumber = Value
				If Me.BuildNumber <= EmbeddedData.ReadInt32(24543) OrElse Me.BuildNumber = EmbeddedData.ReadInt32(24547) Then
					Me.Flags = CType(CInt(Me.Flags) And EmbeddedData.ReadInt32(24551), StatusFlags)
				Else
					Me.Flags = CType(CInt(Me.Flags) Or EmbeddedData.ReadInt32(24555), StatusFlags)
				End If
			Else
				Throw New System.InvalidOperationException(StringResources.ReadString(40016))
			End If
		End Set
	End Property

	Public Property ModifiedTime() As Short
		Get
			Validate2()
			' Same pattern as ExtensionTime, but over Attempts.LaunchCount.
			If (CInt(Me.Flags) And EmbeddedData.ReadInt32(24559)) <> 0 Then
				Return CShort(Me.Attempts.LaunchCount)
			Else
				Return CShort(EmbeddedData.ReadInt32(24563))
			End If
		End Get
		Set(ByVal Value As Short)
			Validate2()
			If (CInt(Me.Flags) And EmbeddedData.ReadInt32(24567)) <> 0 Then
				Me.Attempts.LaunchCount = Value
			End If
		End Set
	End Property

	Public ReadOnly Property SpanLength() As Short
		Get
			' Works as ReservedLength does, from DiskStart and ModifiedTime.
			Dim remaining As Short = CShort(Me.DiskStart - Me.ModifiedTime)
			If remaining < EmbeddedData.ReadInt32(24571) Then
				remaining = CShort(EmbeddedData.ReadInt32(24575))
			End If
			Return remaining
		End Get
	End Property

	''' <summary>
	''' Same flag test as IsEncrypted.
	''' </summary>
	Public ReadOnly Property IsSealed() As Boolean
		Get
			Validate2()
			Return If((CInt(Me.Flags) And EmbeddedData.ReadInt32(24579)) = EmbeddedData.ReadInt32(24583), 1, 0) = EmbeddedData.ReadInt32(24587)
		End Get
	End Property

#End Region
#Region "Property InternalAttributes"
	''' <summary>
	''' Same pattern as FallbackValue, applied to AttributeBits.
	''' </summary>
	Public Property InternalAttributes() As Short
		Get
			Validate2()
			Return Me.AttributeBits
		End Get
		Set(ByVal Value As Short)
			If Me.IsInitialized Then
				Me.AttributeBits = Value
				If Me.AttributeBits <= EmbeddedData.ReadInt32(24591) OrElse Me.AttributeBits = EmbeddedData.ReadInt32(24595) Then
					Me.Flags = CType(CInt(Me.Flags) And EmbeddedData.ReadInt32(24599), StatusFlags)
				Else
					Me.Flags = CType(CInt(Me.Flags) Or EmbeddedData.ReadInt32(24603), StatusFlags)
				End If
			Else
				Throw New System.InvalidOperationException(StringResources.ReadString(40016))
			End If
		End Set
	End Property

	Public Property CreatedTime2() As Short
		Get
			Validate2()
			' Same pattern as ExtensionTime, but over Attempts.SessionCount.
			If (CInt(Me.Flags) And EmbeddedData.ReadInt32(24607)) <> 0 Then
				Return CShort(Me.Attempts.SessionCount)
			Else
				Return CShort(EmbeddedData.ReadInt32(24611))
			End If
		End Get
		Set(ByVal Value As Short)
			Validate2()
			If (CInt(Me.Flags) And EmbeddedData.ReadInt32(24615)) <> 0 Then
				Me.Attempts.SessionCount = Value
			End If
		End Set
	End Property

	Public ReadOnly Property ElapsedSpan() As Short
		Get
			' Works as ReservedLength does, from InternalAttributes and CreatedTime2.
			Dim remaining As Short = CShort(Me.InternalAttributes - Me.CreatedTime2)
			If remaining < EmbeddedData.ReadInt32(24619) Then
				remaining = CShort(EmbeddedData.ReadInt32(24623))
			End If
			Return remaining
		End Get
	End Property

	''' <summary>
	''' Same flag test as IsEncrypted.
	''' </summary>
	Public ReadOnly Property IsEncryptedHeader() As Boolean
		Get
			Validate2()
			Return If((CInt(Me.Flags) And EmbeddedData.ReadInt32(24627)) = EmbeddedData.ReadInt32(24631), 1, 0) = EmbeddedData.ReadInt32(24635)
		End Get
	End Property

#End Region
#Region "Flag properties"
	''' <summary>
	''' The setter ORs in one read mask when Value is True and ANDs another when it is False. Like
	''' the other setters, it throws before initialization. The flag properties that follow repeat
	''' this with their own read values.
	''' </summary>
	Public Property HasDataDescriptor() As Boolean
		Get
			Validate2()
			Return If((CInt(Me.Flags) And EmbeddedData.ReadInt32(24639)) = EmbeddedData.ReadInt32(24643), 1, 0) = EmbeddedData.ReadInt32(24647)
		End Get
		Set(ByVal Value As Boolean)
			If Me.IsInitialized Then
				If Value Then
					Me.Flags = CType(CInt(Me.Flags) Or EmbeddedData.ReadInt32(24651), StatusFlags)
				Else
					Me.Flags = CType(CInt(Me.Flags) And EmbeddedData.ReadInt32(24655), StatusFlags)
				End If
			Else
				Throw New System.InvalidOperationException(StringResources.ReadString(40016))
			End If
		End Set
	End Property

	Public Property IsTextFile() As Boolean
		Get
			Validate2()
			Return If((CInt(Me.Flags) And EmbeddedData.ReadInt32(24659)) = EmbeddedData.ReadInt32(24663), 1, 0) = EmbeddedData.ReadInt32(24667)
		End Get
		Set(ByVal Value As Boolean)
			If Me.IsInitialized Then
				If Value Then
					Me.Flags = CType(CInt(Me.Flags) Or EmbeddedData.ReadInt32(24671), StatusFlags)
				Else
					Me.Flags = CType(CInt(Me.Flags) And EmbeddedData.ReadInt32(24675), StatusFlags)
				End If
			Else
				Throw New System.InvalidOperationException(StringResources.ReadString(40016))
			End If
		End Set
	End Property

	Public Property AllowOffline() As Boolean
		Get
			Validate2()
			Return If((CInt(Me.Flags) And EmbeddedData.ReadInt32(24679)) = EmbeddedData.ReadInt32(24683), 1, 0) = EmbeddedData.ReadInt32(24687)
		End Get
		Set(ByVal Value As Boolean)
			If Me.IsInitialized Then
				If Value Then
					Me.Flags = CType(CInt(Me.Flags) Or EmbeddedData.ReadInt32(24691), StatusFlags)
				Else
					Me.Flags = CType(CInt(Me.Flags) And EmbeddedData.ReadInt32(24695), StatusFlags)
				End If
			Else
				Throw New System.InvalidOperationException(StringResources.ReadString(40016))
			End If
		End Set
	End Property

	Public Property IsUnicodeName() As Boolean
		Get
			Validate2()
			Return If((CInt(Me.Flags) And EmbeddedData.ReadInt32(24699)) = EmbeddedData.ReadInt32(24703), 1, 0) = EmbeddedData.ReadInt32(24707)
		End Get
		Set(ByVal Value As Boolean)
			If Me.IsInitialized Then
				If Value Then
					Me.Flags = CType(CInt(Me.Flags) Or EmbeddedData.ReadInt32(24711), StatusFlags)
				Else
					Me.Flags = CType(CInt(Me.Flags) And EmbeddedData.ReadInt32(24715), StatusFlags)
				End If
			Else
				Throw New System.InvalidOperationException(StringResources.ReadString(40016))
			End If
		End Set
	End Property

	Public Property HasCrc() As Boolean
		Get
			Validate2()
			Return If((CInt(Me.Flags) And EmbeddedData.ReadInt32(24719)) = EmbeddedData.ReadInt32(24723), 1, 0) = EmbeddedData.ReadInt32(24727)
		End Get
		Set(ByVal Value As Boolean)
			If Me.IsInitialized Then
				If Value Then
					Me.Flags = CType(CInt(Me.Flags) Or EmbeddedData.ReadInt32(24731), StatusFlags)
				Else
					Me.Flags = CType(CInt(Me.Flags) And EmbeddedData.ReadInt32(24735), StatusFlags)
				End If
			Else
				Throw New System.InvalidOperationException(StringResources.ReadString(40016))
			End If
		End Set
	End Property

	Public Property IsAligned() As Boolean
		Get
			Validate2()
			Return If((CInt(Me.Flags) And EmbeddedData.ReadInt32(24739)) = EmbeddedData.ReadInt32(24743), 1, 0) = EmbeddedData.ReadInt32(24747)
		End Get
		Set(ByVal Value As Boolean)
			If Me.IsInitialized Then
				If Value Then
					Me.Flags = CType(CInt(Me.Flags) Or EmbeddedData.ReadInt32(24751), StatusFlags)
				Else
					Me.Flags = CType(CInt(Me.Flags) And EmbeddedData.ReadInt32(24755), StatusFlags)
				End If
			Else
				Throw New System.InvalidOperationException(StringResources.ReadString(40016))
			End If
		End Set
	End Property

#End Region
#Region "TryValidate"
	Friend Function TryValidate(ByRef message As String) As Boolean
		' The product id is checked before the key. With both missing, the caller gets the product
		' message. Each early failure sets message from resources; a pass returns the signature
		' result and leaves message as it was.
		If ArrayUtil.IsNullOrEmpty(Me.ProductId) Then
			message = StringResources.ReadString(40101)
			Return EmbeddedData.ReadInt32(24759) <> 0
		End If
		If ArrayUtil.IsNullOrEmpty(Me.KeyText) OrElse ArrayUtil.IsNullOrEmpty(Me.KeyBytes) Then
			message = StringResources.ReadString(40397)
			Return EmbeddedData.ReadInt32(24763) <> 0
		End If
		' CryptoUtil.VerifySignature receives this whole instance together with its key bytes.
		Return CryptoUtil.VerifySignature(Me, Me.KeyBytes)
	End Function


#End Region
#Region "Dispose"
	Public Overloads Sub Dispose()
		' SuppressFinalize runs after the teardown, so the finalizer is not needed.
		Dispose(EmbeddedData.ReadInt32(24767) <> 0)
		System.GC.SuppressFinalize(Me)
	End Sub

	Protected Overloads Overridable Sub Dispose(ByVal disposing As Boolean)
		Try
			If disposing Then
				' One Status value, matched against a read number, skips teardown. Any other
				' status runs the steps in this order, ending with VerifyLicense. The empty Catch
				' discards any exception, which also ends the remaining steps.
				Select Case CInt(Me.Status)
					Case EmbeddedData.ReadInt32(24771)
					Case Else
						Me.CloseLicenseStream(EmbeddedData.ReadInt32(24775) <> 0)
						Me.ReleaseResource()
						Me.ReleaseLock()
						Me.StopChecking()
						Me.StopMonitor(EmbeddedData.ReadInt32(24779) <> 0)
						Me.VerifyLicense()
				End Select
			End If
		Catch
		End Try
	End Sub
#End Region

#Region "Property ExtraData"
	Friend Property ExtraData() As Byte()
		Get
			Validate2()
			' Returns the stored array reference itself, not a copy.
			Return Me.AttributeBytes
		End Get
		Set(ByVal Value() As Byte)
			If Me.IsInitialized Then
				' Nothing is allowed. An array longer than the read limit throws a plain Exception
				' with resource text 40609 before anything is stored.
				If (Value IsNot Nothing) AndAlso Value.Length > EmbeddedData.ReadInt32(24783) Then
					Throw New System.Exception(StringResources.ReadString(40609))
				End If
				Me.AttributeBytes = ArrayUtil.CloneBytes(Value)
				' The flag bit is set for a non-empty array and cleared for Nothing or an empty
				' one.
				If Not ArrayUtil.IsNullOrEmpty(Me.AttributeBytes) Then
					Me.Flags = CType(CInt(Me.Flags) Or EmbeddedData.ReadInt32(24787), StatusFlags)
				Else
					Me.Flags = CType(CInt(Me.Flags) And EmbeddedData.ReadInt32(24791), StatusFlags)
				End If
			Else
				Throw New System.InvalidOperationException(StringResources.ReadString(40016))
			End If
		End Set
	End Property

	Public ReadOnly Property HasPayload() As Boolean
		Get
			Validate2()
			' When AttributeBytes is Nothing, a fixed read value is returned instead of the length
			' test.
			If Me.AttributeBytes IsNot Nothing Then
				Return Me.AttributeBytes.Length > EmbeddedData.ReadInt32(24795)
			Else
				Return EmbeddedData.ReadInt32(24799) <> 0
			End If
		End Get
	End Property


#End Region


#Region "Property Compression"
	Public Property Compression() As EventMask
		Get
			Validate2()
			Return Me.Attributes
		End Get
		Set(ByVal Value As EventMask)
			If Me.IsInitialized Then
				Me.Attributes = Value
				' A non-zero mask sets the flag bit and zero clears it, so the flag tracks whether
				' any attribute is present.
				If CInt(Me.Attributes) <> 0 Then
					Me.Flags = CType(CInt(Me.Flags) Or EmbeddedData.ReadInt32(24803), StatusFlags)
				Else
					Me.Flags = CType(CInt(Me.Flags) And EmbeddedData.ReadInt32(24807), StatusFlags)
				End If
			Else
				Throw New System.InvalidOperationException(StringResources.ReadString(40016))
			End If
		End Set
	End Property

	Public ReadOnly Property IsStored() As Boolean
		Get
			Validate2()
			' Compares the whole Attributes value, not masked bits, with one read number.
			Return If(CInt(Me.Attributes) = EmbeddedData.ReadInt32(24811), 1, 0) = EmbeddedData.ReadInt32(24815)
		End Get
	End Property

#End Region

#Region "Property LastWriteTime (Get)"
	Public ReadOnly Property LastWriteTime() As System.DateTime
		Get
			Validate2()
			' Returns CreatedTime unchanged, DateTime.MinValue included.
			Return Me.CreatedTime
		End Get
	End Property


#End Region
#Region "Property FileTime (Get / Set)"
	Public Property FileTime() As Long
		Get
			Validate2()
			' DateTime.MinValue lies before the FILETIME epoch, where ToFileTime throws, so a
			' fixed read value stands in for it.
			If Me.CreatedTime = System.DateTime.MinValue Then
				Return EmbeddedData.ReadInt32(24819)
			Else
				Return Me.CreatedTime.ToFileTime
			End If
		End Get
		Set(ByVal Value As Long)
			If Me.IsInitialized Then
				' FromFileTime gives local time and throws ArgumentOutOfRangeException for a
				' negative or too-large value.
				Me.CreatedTime = System.DateTime.FromFileTime(Value)
			Else
				Throw New System.InvalidOperationException(StringResources.ReadString(40016))
			End If
		End Set
	End Property

#End Region
End Class
