' Talks to a remote license service over HTTP. Activate and VerifyLicense each build parallel
' arrays of form field names and values, then pass them to SendRequest. The values are an
' encrypted key or product identity, a Base64 machine code and the client version. SendRequest
' posts them to an address formed from NotesText and an action string, unwraps an XML reply to its
' root element's text, and turns a reply with a set prefix into a LicenseException2. Activate
' decrypts and stores its reply, VerifyLicense ignores its reply, and IsActivated4 reads and sets
' bits in Flags.
Imports System.IO
Imports System.Xml
Imports System.Net
Imports System.Text

Partial Public Class LicenseManager2


    ''' <summary>
    ''' Returns at once when already loaded or when Flags or Status bits rule out a check; the third
    ''' guard lets the check proceed only while IsVerifying is set. Every failure, including a
    ''' failed request, is swallowed by the empty Catch.
    ''' </summary>
    Friend Sub VerifyLicense()
        If Me.IsLoaded Then
            Exit Sub
        End If

        Try
            If ((CInt(Me.Flags) And EmbeddedData.ReadInt32(25491)) <> EmbeddedData.ReadInt32(25495)) Then
                Exit Sub
            End If

            If ((CInt(Me.Flags) And EmbeddedData.ReadInt32(25499)) <> 0) Then
                Exit Sub
            End If

            If ((CInt(Me.Flags) And EmbeddedData.ReadInt32(25503)) <> 0 AndAlso Not Me.IsVerifying) Then
                Exit Sub
            End If

            If (CInt(Me.Status) And EmbeddedData.ReadInt32(25507)) <> 0 Then
                Exit Sub
            End If

            ' Each field name sits at the same index as its value in the second array, and both
            ' arrays go together to ArrayUtil.BuildPostData.
            Dim keys As String() = New String(EmbeddedData.ReadInt32(25511) - 1) {}
            keys(EmbeddedData.ReadInt32(25515)) = StringResources.ReadString(41706)
            keys(EmbeddedData.ReadInt32(25519)) = StringResources.ReadString(41729)
            keys(EmbeddedData.ReadInt32(25523)) = StringResources.ReadString(38944)
            Dim values As String() = New String(EmbeddedData.ReadInt32(25527) - 1) {}
            values(EmbeddedData.ReadInt32(25531)) = Me.Encrypt(Me.ProductId & StringResources.ReadString(41703) & Me.Edition)
            values(EmbeddedData.ReadInt32(25535)) = System.Convert.ToBase64String(Me.GetLocalMachineCode())
            values(EmbeddedData.ReadInt32(25539)) = Me.ClientVersion
            ' The reply is not read further, so the only effect is the request itself.
            Dim response As String = Me.SendRequest(StringResources.ReadString(41812), keys, values)
        Catch

        End Try
    End Sub


    ''' <summary>
    ''' Same as the two-argument overload with an empty note.
    ''' </summary>
    Public Function Activate(ByVal licenseKey As String) As ReadMode

        Return Me.Activate(licenseKey, String.Empty)
    End Function


    ''' <summary>
    ''' A key rejected by IsValidLicenseKey returns a failure mode without any network call.
    ''' Exceptions are stored in Errors rather than thrown, and control falls through to the final
    ''' return.
    ''' </summary>
    Public Function Activate(ByVal licenseKey As String, ByVal note As String) As ReadMode
        Try
            If Not Me.IsValidLicenseKey(licenseKey) Then
                Return CType(EmbeddedData.ReadInt32(25543), ReadMode)
            End If

            Dim keys As String() = New String(EmbeddedData.ReadInt32(25547) - 1) {}
            keys(EmbeddedData.ReadInt32(25551)) = StringResources.ReadString(41833)
            keys(EmbeddedData.ReadInt32(25555)) = StringResources.ReadString(41729)
            keys(EmbeddedData.ReadInt32(25559)) = StringResources.ReadString(41846)
            keys(EmbeddedData.ReadInt32(25563)) = StringResources.ReadString(38944)
            Dim values As String() = New String(EmbeddedData.ReadInt32(25567) - 1) {}
            values(EmbeddedData.ReadInt32(25571)) = Me.Encrypt(licenseKey)
            values(EmbeddedData.ReadInt32(25575)) = System.Convert.ToBase64String(Me.GetLocalMachineCode())
            values(EmbeddedData.ReadInt32(25579)) = Me.Encrypt(note)
            values(EmbeddedData.ReadInt32(25583)) = Me.ClientVersion
            Dim response As String = Me.SendRequest(StringResources.ReadString(41863), keys, values)
            ' Decrypt may yield Nothing, so that is checked before Length; only a reply longer
            ' than the threshold is kept as ActivationPayload and gives the success mode.
            response = Me.Decrypt(response)
            If response IsNot Nothing Then
                If response.Length > EmbeddedData.ReadInt32(25587) Then
                    Me.ActivationPayload = response
                    Return CType(EmbeddedData.ReadInt32(25591), ReadMode)
                End If
            End If
        Catch ex As System.Exception

            Me.Errors(CType(EmbeddedData.ReadInt32(25595), LicenseHost)) = ex
        End Try
        Return CType(EmbeddedData.ReadInt32(25599), ReadMode)
    End Function


    ''' <summary>
    ''' Called before Method, ContentType and the body are set, so an override can adjust the
    ''' request, but its Method and ContentType get overwritten afterwards.
    ''' </summary>
    Public Overridable Sub ConfigureRequest(ByVal request As System.Net.HttpWebRequest)
    End Sub

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig)> _
    Public Function SendRequest(ByVal action As String, ByVal keys As String(), ByVal values As String()) As String


        ' NotesText is the base address of the service; without it no request is built.
        If Me.NotesText Is Nothing OrElse Me.NotesText.Length = 0 Then
            Throw New System.InvalidOperationException(StringResources.ReadString(41892))
        End If
        Dim url As String = ArrayUtil.CombineUrl(Me.NotesText, action)
        Dim request As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(url), System.Net.HttpWebRequest)
        Me.ConfigureRequest(request)
        request.Method = StringResources.ReadString(42094)
        request.ContentType = StringResources.ReadString(42103)

        Dim postData As String = ArrayUtil.BuildPostData(keys, values)
        Dim bytes() As Byte = System.Text.Encoding.ASCII.GetBytes(postData)
        ' ContentLength must be set before the request stream is opened; the body is written only
        ' when it exceeds the threshold.
        request.ContentLength = CLng(bytes.Length)
        Dim requestStream As System.IO.Stream
        If bytes.Length > EmbeddedData.ReadInt32(25603) Then
            requestStream = request.GetRequestStream()
            requestStream.Write(bytes, EmbeddedData.ReadInt32(25607), bytes.Length)
            requestStream.Close()
        End If

        Dim response As System.Net.WebResponse = request.GetResponse()
        Dim reader As New System.IO.StreamReader(response.GetResponseStream())
        Dim result As String = reader.ReadToEnd()
        If result.Length > EmbeddedData.ReadInt32(25611) Then
            Try

                Dim document As New System.Xml.XmlDocument
                ' With no resolver, external entities or DTDs named in the reply are not fetched.
                document.XmlResolver = Nothing
                document.LoadXml(result)
                result = document.DocumentElement.InnerText
            Catch
                ' Any parse failure becomes one generic exception, dropping the original error.
                Throw New System.Exception(StringResources.ReadString(42170))
            End Try
        End If

        ' A server-reported error: the prefix is removed and the rest becomes the exception
        ' message.
        If result.StartsWith(StringResources.ReadString(42203)) Then
            Throw New LicenseException2(result.Substring(StringResources.ReadString(42203).Length))
        End If
        Return result
    End Function

    Public Property IsActivated4() As Boolean
        Get
            ' Validate2 runs before Flags is read, so the masked test sees any change it makes to
            ' Flags.
            Dim valid As Boolean = Me.Validate2()
            Return If((CInt(Me.Flags) And EmbeddedData.ReadInt32(25615)) = EmbeddedData.ReadInt32(25619), 1, 0) = EmbeddedData.ReadInt32(25623)
        End Get
        Set(ByVal Value As Boolean)
            ' Setting needs an initialized manager; True ORs one mask into Flags, False ANDs
            ' another mask to clear bits.
            If Not Me.IsInitialized Then
                Throw New System.InvalidOperationException(StringResources.ReadString(40016))
            End If

            If Value Then
                Me.Flags = CType(CInt(Me.Flags) Or EmbeddedData.ReadInt32(25627), StatusFlags)
                Return
            End If
            Me.Flags = CType(CInt(Me.Flags) And EmbeddedData.ReadInt32(25631), StatusFlags)
        End Set
    End Property


End Class
