Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' All state is shared and set once by the shared constructor, which runs before any member is
''' used; the public members then follow one of three branches by licenseMode, so the mode must be
''' final before they are called.
''' </summary>
Friend NotInheritable Class LicenseManager
  Private Shared cryptoLicense As RenleTro.ReaderCryptoLicense
  ''' <summary>
  ''' Chooses the branch (0, 1 or 2) in IsLicenseValid, GetLicenseType, LicenseKey and
  ''' WriteActivationFile; the shared constructor always overwrites this initial value.
  ''' </summary>
  Private Shared licenseMode As Integer = EmbeddedData.ReadInt32(400)
  Private Shared deviceId As String = ""
  ''' <summary>
  ''' Preallocated with an embedded length; replaced by the UTF-8 bytes of the device id only when
  ''' one is read.
  ''' </summary>
  Private Shared deviceIdBytes As Byte() = New Byte(EmbeddedData.ReadInt32(404) - 1) {}
  Private Shared encodedDeviceId As String = ""
  Private Shared esn As String = ""
  ''' <summary>
  ''' Stays empty unless ComputeExpectedKey passes its check; in mode 1 it is compared with the key
  ''' read from the key file.
  ''' </summary>
  Private Shared expectedKey As String = ""
  Private Shared rootElementName As String = StringResources.ReadString(618)
  Private Shared licenseFolder As String = Path.Combine(StringResources.ReadString(145), StringResources.ReadString(637))
  Private Shared activationFilePath As String = Path.Combine(licenseFolder, StringResources.ReadString(662))
  Private Shared keyFilePath As String = Path.Combine(licenseFolder, StringResources.ReadString(697))
  Private Shared licenseFilePath As String = Path.Combine(licenseFolder, StringResources.ReadString(720))

  ''' <summary>
  ''' The order matters: the license file is loaded first, the mode is chosen from which files
  ''' exist, and the device id steps run last because each reads fields set by the one before it.
  ''' </summary>
  Shared Sub New()
    Try
      cryptoLicense = New RenleTro.ReaderCryptoLicense(StringResources.ReadString(743), StringResources.ReadString(945))
      cryptoLicense.LicenseKey3 = StringResources.ReadString(945)
      cryptoLicense.LicenseType = CType(EmbeddedData.ReadInt32(408), InventoryMode)
      cryptoLicense.FilePath = licenseFilePath
      cryptoLicense.TryLoad()
    Catch ex As Exception
      licenseMode = EmbeddedData.ReadInt32(412)
      Try
        ' A license file that failed to load is removed so the File.Exists check below does not
        ' count it; a failed delete is ignored.
        File.Delete(licenseFilePath)
      Catch deleteEx As Exception
      End Try
    End Try

    ' The license file takes precedence over the key file; with neither present a third mode is
    ' used.
    If File.Exists(licenseFilePath) Then
      licenseMode = EmbeddedData.ReadInt32(416)
    ElseIf File.Exists(keyFilePath) Then
      licenseMode = EmbeddedData.ReadInt32(420)
    Else
      licenseMode = EmbeddedData.ReadInt32(424)
    End If

    LoadDeviceId()
    EncodeDeviceId()
    ComputeExpectedKey()
  End Sub

  ''' <summary>
  ''' Mode 2 compares the loaded HostContext with an embedded value, mode 1 checks the key file,
  ''' mode 0 returns an embedded flag, and any other mode returns False, the Boolean default.
  ''' </summary>
  Friend Shared Function IsLicenseValid() As Boolean
    Dim result As Boolean
    Select Case licenseMode
      Case 2
        Return CInt(cryptoLicense.HostContext) = EmbeddedData.ReadInt32(264)
      Case 1
        Dim key As String = Nothing
        ' A missing or unreadable key file gives an embedded fallback result without any
        ' comparison.
        If Not TryReadKeyFile(key) Then
          Return EmbeddedData.ReadInt32(268) <> 0
        End If
        Return StrComp(expectedKey, key, If(EmbeddedData.ReadInt32(272) <> 0, CompareMethod.Text, CompareMethod.Binary)) = EmbeddedData.ReadInt32(276)
      Case 0
        Return EmbeddedData.ReadInt32(280) <> 0
      Case Else
        Return result
    End Select
  End Function

  Public Shared Function GetLicenseType() As String
    Select Case licenseMode
      Case 0, 2
        Return cryptoLicense.HostContext.ToString()
      Case Else
        Return ""
    End Select
  End Function

  ''' <summary>
  ''' Modes 0 and 2 use the machine code from the loaded license; every other mode returns the
  ''' Base64 device id, which is empty if none was read.
  ''' </summary>
  Friend Shared ReadOnly Property LicenseKey() As String
    Get
      Select Case licenseMode
        Case 0, 2
          Return cryptoLicense.GetMachineCodeString()
        Case 1
          Return encodedDeviceId
        Case Else
          Return encodedDeviceId
      End Select
    End Get
  End Property

  ''' <summary>
  ''' Sets esn as a side effect. If the reader throws, uniqueId is cleared and the result keeps its
  ''' embedded default.
  ''' </summary>
  Private Shared Function TryGetDeviceId(ByRef uniqueId As String) As Boolean
    Dim result As Boolean = EmbeddedData.ReadInt32(284) <> 0
    Try
      Dim reader As DeviceIdReader = New DeviceIdReader()
      uniqueId = reader.UniqueIdText
      esn = reader.Esn
      result = If(String.IsNullOrEmpty(uniqueId), 1, 0) = EmbeddedData.ReadInt32(288)
    Catch ex As Exception
      uniqueId = ""
    End Try
    Return result
  End Function

  ''' <summary>
  ''' When no device id is obtained, a resource string is used instead and deviceIdBytes keeps its
  ''' preallocated array.
  ''' </summary>
  Private Shared Sub LoadDeviceId()
    Dim uniqueId As String = ""
    Try
      If TryGetDeviceId(uniqueId) Then
        deviceId = uniqueId
        deviceIdBytes = Encoding.UTF8.GetBytes(deviceId)
        Return
      End If
      deviceId = StringResources.ReadString(466)
    Catch ex As Exception
      deviceId = StringResources.ReadString(466)
    End Try
  End Sub

  Private Shared Sub EncodeDeviceId()
    If StrComp(deviceId, "", If(EmbeddedData.ReadInt32(296) <> 0, CompareMethod.Text, CompareMethod.Binary)) = EmbeddedData.ReadInt32(300) Then
      Return
    End If

    Dim esnBytes As Byte()
    Dim current As Byte
    Dim index As Integer
    Dim bytes As Byte() = deviceIdBytes
    index = EmbeddedData.ReadInt32(304)
    Do While index < bytes.Length
      current = bytes(index)
      current = CByte((current Xor EmbeddedData.ReadInt32(308)) And EmbeddedData.ReadInt32(312))
      index += EmbeddedData.ReadInt32(316)
    Loop

    ' The Base64 form is taken from deviceIdBytes, for example "ab" gives bytes 0x61 0x62 and
    ' "YWI="; esn is replaced by its own Base64 form, which later steps use.
    encodedDeviceId = Convert.ToBase64String(deviceIdBytes)
    esnBytes = Encoding.UTF8.GetBytes(esn)
    esn = Convert.ToBase64String(esnBytes)
  End Sub

  Private Shared Sub ComputeExpectedKey()
    ' The hash is computed first, but expectedKey is only assigned when the check below lets
    ' execution continue.
    Dim hashed As String = RenleTro.Security.EncryptStringSHA1(deviceId)
    If StrComp(deviceId, "", If(EmbeddedData.ReadInt32(320) <> 0, CompareMethod.Text, CompareMethod.Binary)) = EmbeddedData.ReadInt32(324) Then
      Return
    End If
    expectedKey = hashed
  End Sub

  ''' <summary>
  ''' The XML is first written to a temporary file, so an incomplete write never replaces the
  ''' existing activation file.
  ''' </summary>
  Friend Shared Function SaveActivationFile() As Boolean
    Dim tempPath As String = Path.GetTempFileName()
    If WriteActivationFile(tempPath) Then
      If File.Exists(activationFilePath) Then
        File.Delete(activationFilePath)
      End If
      Dim folder As String = Path.GetDirectoryName(activationFilePath)
      If Not Directory.Exists(folder) Then
        Directory.CreateDirectory(folder)
      End If
      ' File.Move throws if the target exists, which is why any earlier file is deleted first.
      File.Move(tempPath, activationFilePath)
      Return EmbeddedData.ReadInt32(368) <> 0
    End If
    Return EmbeddedData.ReadInt32(372) <> 0
  End Function

  ''' <summary>
  ''' Modes 0 and 2 write the version, license key, encoded id and a hash of the encoded id joined
  ''' with the Base64 esn; mode 1 writes the encoded id, esn and a hash of the encoded id; other
  ''' modes leave the root empty.
  ''' </summary>
  Private Shared Function WriteActivationFile(ByVal filePath As String) As Boolean
    Dim result As Boolean
    Try
      Dim writer As XmlTextWriter = New XmlTextWriter(filePath, Encoding.UTF8)
      writer.WriteStartDocument()
      writer.WriteStartElement(rootElementName)
      Select Case licenseMode
        Case 0, 2
          writer.WriteElementString(StringResources.ReadString(490), My.Application.Info.Version.ToString())
          writer.WriteElementString(StringResources.ReadString(505), LicenseKey)
          writer.WriteElementString(StringResources.ReadString(514), encodedDeviceId)
          writer.WriteElementString(StringResources.ReadString(523), RenleTro.Security.EncryptStringMD5(encodedDeviceId & esn))
        Case 1
          writer.WriteElementString(StringResources.ReadString(532), encodedDeviceId)
          writer.WriteElementString(StringResources.ReadString(559), esn)
          writer.WriteElementString(StringResources.ReadString(578), RenleTro.Security.EncryptStringMD5(encodedDeviceId))
      End Select
      writer.WriteEndElement()
      writer.WriteEndDocument()
      writer.Close()
      result = EmbeddedData.ReadInt32(376) <> 0
    Catch ex As Exception
      Return EmbeddedData.ReadInt32(380) <> 0
    End Try
    Return result
  End Function

  ''' <summary>
  ''' key is Nothing whenever the file is missing or cannot be parsed; clearing XmlResolver stops
  ''' the parser from fetching external resources.
  ''' </summary>
  Private Shared Function TryReadKeyFile(ByRef key As String) As Boolean
    key = Nothing
    If Not File.Exists(keyFilePath) Then
      Return EmbeddedData.ReadInt32(384) <> 0
    End If
    Dim result As Boolean
    Try
      Dim doc As XmlDocument = New XmlDocument()
      doc.XmlResolver = Nothing
      doc.Load(keyFilePath)
      result = ReadKeyFromXml(doc, key)
    Catch ex As Exception
      Return EmbeddedData.ReadInt32(388) <> 0
    End Try
    Return result
  End Function

  ''' <summary>
  ''' A missing root or child element, including a NullReferenceException from a missing root, is
  ''' caught by the inner handler, so key becomes Nothing while the success flag is still returned.
  ''' </summary>
  Private Shared Function ReadKeyFromXml(ByVal doc As XmlDocument, ByRef key As String) As Boolean
    Dim result As Boolean
    Try
      Dim root As XmlElement = doc(rootElementName)
      Try
        key = root(StringResources.ReadString(597)).InnerText
      Catch ex As Exception
        key = Nothing
      End Try
      result = EmbeddedData.ReadInt32(392) <> 0
    Catch ex As Exception
      Return EmbeddedData.ReadInt32(396) <> 0
    End Try
    Return result
  End Function
End Class
