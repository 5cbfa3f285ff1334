' Loads, saves and deletes a license text payload in a file, a registry value or an assembly
' resource, and copies state between LicenseManager2 instances. LicenseType picks the storage
' branch in TryLoad, TrySave and TryDelete, and changing it resets Status, State and Errors. Those
' three methods catch their exceptions, record them in Errors keyed by a LicenseHost value and
' report the outcome as a Boolean. The registry branches start at MachineCode and retry at each
' path GetParentKey derives until one attempt succeeds. CopyFrom and CopyStateFrom copy the stored
' fields and move the notifier, timer, stop signal and worker thread off the source.
Option Strict On

Imports System.IO
Imports Microsoft.Win32
Imports System.Xml.Serialization
Imports System.Reflection
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Partial Public Class LicenseManager2

#Region " Implementation of non-persisted properties "

    ''' <summary>
    ''' Backing field for AssemblyIdentity; it is also cloned, not shared, when CopyBaseState copies
    ''' state.
    ''' </summary>
    Private AssemblyId As System.Reflection.AssemblyName
    ''' <summary>
    ''' The getter runs Validate2 first. The setter throws InvalidOperationException unless
    ''' IsInitialized; assigning Nothing ANDs Flags with a mask, and any other value ORs bits into
    ''' Flags.
    ''' </summary>
    <ComVisible(False)> _
    Property AssemblyIdentity() As System.Reflection.AssemblyName
        Get
            Me.Validate2()
            Return Me.AssemblyId
        End Get
        Set(ByVal value As System.Reflection.AssemblyName)
            If Not Me.IsInitialized Then Throw New System.InvalidOperationException(StringResources.ReadString(40016))
            Me.AssemblyId = value
            If value Is Nothing Then
                Me.Flags = CType(Me.Flags And EmbeddedData.ReadInt32(26599), StatusFlags)
            Else
                Me.Flags = CType(Me.Flags Or EmbeddedData.ReadInt32(26603), StatusFlags)
            End If
        End Set
    End Property
    ''' <summary>
    ''' The masked Flags are compared with a constant, turned into 1 or 0, and compared with a
    ''' second constant, so whether a match yields True depends on that second constant.
    ''' </summary>
    <ComVisible(False)> _
    ReadOnly Property IsPersisted() As Boolean
        Get
            Me.Validate2()
            Return If((Me.Flags And EmbeddedData.ReadInt32(26607)) = EmbeddedData.ReadInt32(26611), 1, 0) = EmbeddedData.ReadInt32(26615)
        End Get
    End Property
    ''' <summary>
    ''' Same derivation as IsPersisted but with its own mask. The setter has the same IsInitialized
    ''' gate as AssemblyIdentity; False ANDs a mask into Flags and True ORs bits in.
    ''' </summary>
    <ComVisible(False)> _
    Property IsEnabled() As Boolean
        Get
            Me.Validate2()
            Return If((Me.Flags And EmbeddedData.ReadInt32(26619)) = EmbeddedData.ReadInt32(26623), 1, 0) = EmbeddedData.ReadInt32(26627)
        End Get
        Set(ByVal value As Boolean)
            If Not Me.IsInitialized Then Throw New System.InvalidOperationException(StringResources.ReadString(40016))
            If Not value Then
                Me.Flags = CType(Me.Flags And EmbeddedData.ReadInt32(26631), StatusFlags)
            Else
                Me.Flags = CType(Me.Flags Or EmbeddedData.ReadInt32(26635), StatusFlags)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Plain access to LoadedAssembly, with no Validate2 or initialization check; the resource
    ''' branch of TryLoad reads from that assembly.
    ''' </summary>
    Property SourceAssembly() As System.Reflection.Assembly
        Get
            Return LoadedAssembly
        End Get
        Set(ByVal value As System.Reflection.Assembly)
            LoadedAssembly = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' CopyStateFrom does not copy State, so it is assigned here after the rest of the state.
    ''' </summary>
    <ComVisible(False), _
    EditorBrowsable(EditorBrowsableState.Never)> _
    Public Sub CopyFrom(ByVal source As LicenseManager2)
        Me.CopyStateFrom(source)
        Me.State = source.State
    End Sub

    ''' <summary>
    ''' Order matters: the base fields come first, then the shared objects are re-owned, and
    ''' TransferLinks runs last so the source loses its notifier, timer and thread only after
    ''' everything else is copied.
    ''' </summary>
    <MethodImplAttribute(MethodImplOptions.PreserveSig)> _
    Public Overridable Sub CopyStateFrom(ByVal source As LicenseManager2)

        Me.CopyBaseState(source)
        Me.ProductId = source.ProductId
        Me.QuotaData = source.QuotaData
        ' QuotaData and CurrentSession are shared with the source, not duplicated, and their owner
        ' is pointed at this instance, so the source's objects now report this instance as owner.
        If Not Me.QuotaData Is Nothing Then Me.QuotaData._storage = Me
        Me.CurrentSession = source.CurrentSession
        If Not Me.CurrentSession Is Nothing Then Me.CurrentSession._owner = Me
        Me.Status = source.Status

        ' --- clear the persisted-fields of the other object

        Me.TransferLinks(source)
    End Sub

    ''' <summary>
    ''' Moves each link rather than sharing it: every source field is set to Nothing right after it
    ''' is copied, so the source no longer holds the stop signal or worker thread.
    ''' </summary>
    Private Sub TransferLinks(ByVal source As LicenseManager2)
        Me.Notifier = source.Notifier
        source.Notifier = Nothing
        Me.TrialStart = source.TrialStart
        source.TrialStart = Nothing
        Me.LastTimer = source.LastTimer
        source.LastTimer = Nothing
        Me.StopSignal = source.StopSignal ' Taking over!
        Me.WorkerThread = source.WorkerThread ' Taking over!
        source.StopSignal = Nothing ' Taking over!
        source.WorkerThread = Nothing ' Taking over!
    End Sub

    ''' <summary>
    ''' Copies field by field. AttributeBytes goes through ArrayUtil.CloneBytes and AssemblyId is
    ''' cloned; Data, Blob, DataBytes and the other fields are assigned directly.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Sub CopyBaseState(ByVal source As LicenseManager2)
        Me.Flags = source.Flags
        Me.Validation = source.Validation
        Me.StatusFlags = source.StatusFlags
        Me.Attributes = source.Attributes
        Me.AttributeBytes = ArrayUtil.CloneBytes(source.AttributeBytes)
        Me.CreatedTime = source.CreatedTime
        Me.ExpirationDate = source.ExpirationDate
        Me.Data = source.Data
        Me.Blob = source.Blob
        Me.Priority = source.Priority
        Me.ActivationNote = source.ActivationNote
        Me.DataBytes = source.DataBytes
        Me.Generation = source.Generation
        Me.BuildNumber = source.BuildNumber
        Me.AttributeBits = source.AttributeBits
        Me.MajorVersion = source.MajorVersion
        Me.Alignment = source.Alignment
        Me.GraceDaysValue = source.GraceDaysValue
        Me.Sequence = source.Sequence
        Me.Hash = source.Hash
        Me.Duration = source.Duration
        Me.Attempts2 = source.Attempts2

        Me.LastCheck = source.LastCheck
        Me.Label = source.Label

        'Clone the assembly name
        Me.AssemblyId = If(source.AssemblyId Is Nothing, Nothing, TryCast(source.AssemblyId.Clone, System.Reflection.AssemblyName))

        ' Runs after every field, including the cloned AssemblyId, has been assigned; its Boolean
        ' argument comes from EmbeddedData.
        Me.Dispose(EmbeddedData.ReadInt32(26639) <> 0)
    End Sub

    ''' <summary>
    ''' Compared against EmbeddedData constants in TryLoad, TrySave and TryDelete to choose the
    ''' file, registry or resource branch.
    ''' </summary>
    Private LicenseTypeValue As InventoryMode
    ''' <summary>
    ''' Setting a store type resets Status and State to fixed values, calls Dispose and clears
    ''' Errors, so failures recorded for the previous store do not carry over.
    ''' </summary>
    Property LicenseType() As InventoryMode
        Get
            Return LicenseTypeValue
        End Get
        Set(ByVal value As InventoryMode)


            ' Set the new store type
            LicenseTypeValue = value
            Me.Status = CType(EmbeddedData.ReadInt32(26643), LicenseHost) : Me.State = CType(EmbeddedData.ReadInt32(26647), LicenseState)
            Me.Dispose()
            ' --- Clear the exception list
            Me.Errors.Clear()
        End Set
    End Property

    ''' <summary>
    ''' success starts from a constant, and each branch sets it after a read. The outer Catch stores
    ''' any escaping exception in Errors, so the caller gets the current success value instead of an
    ''' exception.
    ''' </summary>
    <MethodImplAttribute(MethodImplOptions.PreserveSig)> _
    Public Overridable Function TryLoad() As Boolean

        Dim success As Boolean = EmbeddedData.ReadInt32(26651) <> 0
        Try

            If Me.LicenseTypeValue = EmbeddedData.ReadInt32(26655) Then

                ' Reads the whole file at FilePath; a missing or locked file throws into the outer
                ' handler.
                Using reader As StreamReader = System.IO.File.OpenText(Me.FilePath)
                    Me.ActivationPayload = reader.ReadToEnd
                    success = EmbeddedData.ReadInt32(26659) <> 0
                End Using

            End If

            If Me.LicenseTypeValue = EmbeddedData.ReadInt32(26663) Then


                ' --- find registry key
                Dim tkt As RegistryKey = Nothing
                Dim tkn As String = Nothing
                ' tkt and tkn start as Nothing and are used only after OpenRegistryKey returns
                ' True, so that call supplies both the opened key and the value name for path tkv.
                Dim tkv As String = Me.MachineCode
                ' An exception at one path is recorded and the search moves up through
                ' GetParentKey; the loop ends on the first success or when GetParentKey returns
                ' Nothing.
                Do ' until there are no more keys
                    Try
                        If OpenRegistryKey(tkt, tkn, tkv, EmbeddedData.ReadInt32(26667) <> 0) Then
                            Using tkt '  Dispose the key when done

                                Dim tObj As Object = tkt.GetValue(tkn) ' find the value
                                ' A missing value throws into the inner Catch, so the search
                                ' continues at the parent path.
                                If tObj Is Nothing Then Throw New System.Exception(StringResources.ReadString(42228))

                                ' Byte() values, as written by TrySave, are decoded as UTF-8 and
                                ' strings are taken as they are; a value of any other type leaves
                                ' success unchanged, so the loop moves on.
                                If TypeOf tObj Is Byte() Then
                                    Dim data() As Byte = CType(tObj, Byte())
                                    Me.ActivationPayload = System.Text.Encoding.UTF8.GetString(data, EmbeddedData.ReadInt32(26671), data.Length)
                                    success = EmbeddedData.ReadInt32(26675) <> 0
                                    ' Clears the entry set by an earlier failed path, so a
                                    ' successful read leaves no stale error.
                                    Me.Errors(CType(EmbeddedData.ReadInt32(26679), LicenseHost)) = Nothing ' Clear any exceptions
                                ElseIf TypeOf tObj Is String Then
                                    Me.ActivationPayload = CType(tObj, String)
                                    success = EmbeddedData.ReadInt32(26683) <> 0
                                    Me.Errors(CType(EmbeddedData.ReadInt32(26687), LicenseHost)) = Nothing  ' Clear any exceptions
                                End If
                            End Using
                        End If

                    Catch ex As System.Exception
                        Me.Errors(CType(EmbeddedData.ReadInt32(26691), LicenseHost)) = ex
                    End Try

                    If success Then Exit Do
                    tkv = Me.GetParentKey(tkv)
                Loop Until tkv Is Nothing
            End If

            ' The resource name comes from ProductVersion, exposed as OwnerEmail, and must be
            ' non-empty. ReleaseResources runs before LoadedAssembly is checked for Nothing.
            If Me.LicenseTypeValue = EmbeddedData.ReadInt32(26695) Then

                ' raise error if resource name not set
                If Me.ProductVersion Is Nothing OrElse Me.ProductVersion = "" Then Throw New System.Exception(StringResources.ReadString(42323))
                Dim editedName As String = Me.ProductVersion

                ' resolve the assembly reference
                Me.ReleaseResources()
                If Me.LoadedAssembly Is Nothing Then Throw New System.Exception(StringResources.ReadString(42416))

                ' If IndexOf equals the constant, the whole name is treated as a manifest resource
                ' name; otherwise it is split into a ResourceManager base name and a value name.
                Dim seperatorIndex As Integer = editedName.IndexOf(ChrW(EmbeddedData.ReadInt32(26699)))
                If seperatorIndex = EmbeddedData.ReadInt32(26703) Then

                    ' open resource stream
                    Dim resourceStream As Stream = Me.LoadedAssembly.GetManifestResourceStream(editedName)
                    ' GetManifestResourceStream returns Nothing for an unknown name, which becomes
                    ' an exception here.
                    If resourceStream Is Nothing Then Throw New System.Exception(StringResources.ReadString(42541))

                    ' create stream reader for string
                    Dim writer As New System.IO.StreamReader(resourceStream, System.Text.Encoding.ASCII)
                    Me.ActivationPayload = writer.ReadToEnd
                    writer.Close()
                    resourceStream.Close()
                    ' return success
                    success = EmbeddedData.ReadInt32(26707) <> 0

                Else
                    ' separate the string into its parts
                    Dim resFileNameComponent As String = editedName.Substring(EmbeddedData.ReadInt32(26711), seperatorIndex)
                    resFileNameComponent = resFileNameComponent.Replace(StringResources.ReadString(42689), "")
                    ' Substring(start, seperatorIndex) takes seperatorIndex characters, so with a
                    ' zero start the base name ends just before the separator; the value name
                    ' starts after it, at the offset.
                    Dim resValNameComponent As String = editedName.Substring(seperatorIndex + EmbeddedData.ReadInt32(26715))

                    ' Open the resx manager 
                    Dim resMan As New System.Resources.ResourceManager(resFileNameComponent, Me.LoadedAssembly)

                    ' get resource value
                    Dim tObj As Object = resMan.GetObject(resValNameComponent)
                    ' GetObject returns Nothing for a missing name. A non-string value passes this
                    ' check, and TryCast then sets ActivationPayload to Nothing while success is
                    ' still set.
                    If tObj Is Nothing Then Throw New System.Exception(StringResources.ReadString(42541))
                    Me.ActivationPayload = TryCast(tObj, String)

                    ' release resources
                    resMan.ReleaseAllResources()

                    ' return success
                    success = EmbeddedData.ReadInt32(26719) <> 0

                End If

            End If

        Catch ex As System.Exception
            Me.Errors(CType(EmbeddedData.ReadInt32(26723), LicenseHost)) = ex
        End Try
        Return success

    End Function

    ''' <summary>
    ''' Returns Nothing for any path that lacks the prefix, which ends the registry loops. Replace
    ''' changes every occurrence of the prefix, not only the leading one.
    ''' </summary>
    Private Function GetParentKey(ByVal keyPath As String) As String
        If keyPath.StartsWith(StringResources.ReadString(42710)) Then
            Return keyPath.Replace(StringResources.ReadString(42710), StringResources.ReadString(42731))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Mirrors TryLoad but writes ProductId rather than ActivationPayload; errors are caught and
    ''' recorded the same way.
    ''' </summary>
    <MethodImplAttribute(MethodImplOptions.PreserveSig)> _
    Public Overridable Function TrySave() As Boolean

        Dim success As Boolean = EmbeddedData.ReadInt32(26727) <> 0
        Try

            If Me.LicenseTypeValue = EmbeddedData.ReadInt32(26731) Then

                ' CreateText creates the file or overwrites an existing one.
                Using writer As StreamWriter = System.IO.File.CreateText(Me.FilePath)
                    writer.Write(Me.ProductId)
                    success = EmbeddedData.ReadInt32(26735) <> 0
                End Using

            End If

            If Me.LicenseTypeValue = EmbeddedData.ReadInt32(26739) Then

                ' --- find registry key
                Dim tkt As RegistryKey = Nothing
                Dim tkn As String = Nothing
                Dim tkv As String = Me.MachineCode
                Do
                    Try
                        If OpenRegistryKey(tkt, tkn, tkv, EmbeddedData.ReadInt32(26743) <> 0) Then
                            Using tkt
                                Dim data() As Byte

                                ' GetBytes throws when ProductId is Nothing; the inner Catch
                                ' records it and the loop tries the parent path.
                                data = System.Text.Encoding.UTF8.GetBytes(Me.ProductId)
                                ' Stored as a Byte() value, which TryLoad's Byte() case reads back
                                ' as UTF-8.
                                tkt.SetValue(tkn, data)
                                success = EmbeddedData.ReadInt32(26747) <> 0
                                Me.Errors(CType(EmbeddedData.ReadInt32(26751), LicenseHost)) = Nothing ' Clear any exceptions
                            End Using
                        End If
                    Catch ex As System.Exception
                        Me.Errors(CType(EmbeddedData.ReadInt32(26755), LicenseHost)) = ex
                    End Try

                    If success Then Exit Do
                    tkv = Me.GetParentKey(tkv)
                Loop Until tkv Is Nothing
            End If

            If Me.LicenseTypeValue = EmbeddedData.ReadInt32(26759) Then
                ' Writing to an assembly resource is refused; the exception is recorded by the
                ' outer Catch and success keeps its initial value.
                Throw New System.InvalidOperationException(StringResources.ReadString(42786))
            End If


        Catch ex As System.Exception
            Me.Errors(CType(EmbeddedData.ReadInt32(26763), LicenseHost)) = ex
        End Try
        Return success

    End Function

    ''' <summary>
    ''' Success in the file branch needs the file to exist and be deleted; any error there is
    ''' swallowed without an entry in Errors.
    ''' </summary>
    <MethodImplAttribute(MethodImplOptions.PreserveSig)> _
    Public Overridable Function TryDelete() As Boolean

        Dim success As Boolean = EmbeddedData.ReadInt32(26767) <> 0
        Try
            If Me.LicenseTypeValue = EmbeddedData.ReadInt32(26771) Then

                Try
                    If File.Exists(Me.FilePath) Then
                        System.IO.File.Delete(Me.FilePath)
                        success = EmbeddedData.ReadInt32(26775) <> 0
                    End If
                Catch
                End Try

            End If

            If Me.LicenseTypeValue = EmbeddedData.ReadInt32(26779) Then

                ' --- find registry key
                Dim tkt As Microsoft.Win32.RegistryKey = Nothing
                Dim tkn As String = Nothing
                Dim tkv As String = Me.MachineCode
                Do
                    Try
                        If OpenRegistryKey(tkt, tkn, tkv, EmbeddedData.ReadInt32(26783) <> 0) Then
                            Using tkt
                                ' The Boolean argument of DeleteValue sets whether a missing value
                                ' throws; a throw is recorded and the parent path is tried.
                                tkt.DeleteValue(tkn, EmbeddedData.ReadInt32(26787) <> 0)
                                success = EmbeddedData.ReadInt32(26791) <> 0
                                Me.Errors(CType(EmbeddedData.ReadInt32(26795), LicenseHost)) = Nothing ' Clear any exceptions
                            End Using
                        End If
                    Catch ex As System.Exception
                        Me.Errors(CType(EmbeddedData.ReadInt32(26799), LicenseHost)) = ex
                    End Try

                    If success Then Exit Do
                    tkv = Me.GetParentKey(tkv)
                Loop Until tkv Is Nothing
            End If

        Catch ex As System.Exception
            Me.Errors(CType(EmbeddedData.ReadInt32(26803), LicenseHost)) = ex
        End Try
        Return success
    End Function

    ' Provide the default full file path beside the executing assembly
    Private Function GetDefaultFilePath() As String
        ' The file name is the executing assembly's name without extension plus a suffix from
        ' StringResources, placed in the directory part of its CodeBase; any failure gives
        ' String.Empty.
        Try
            Dim FullName As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase
            Dim FilePath As String = System.IO.Path.GetFileNameWithoutExtension(FullName)
            FullName = System.IO.Path.GetDirectoryName(FullName)
            FullName = System.IO.Path.Combine(FullName, FilePath & StringResources.ReadString(42899))

            Return FullName
        Catch
        End Try
        Return String.Empty
    End Function

    ' Provide the registry key prefix
    Private Function GetDescription() As String
        ' Encodes KeyText with ArrayUtil.Encode and wraps it in two strings from StringResources;
        ' any exception yields String.Empty.
        Try

            Dim RegKeyPrefix As String = ArrayUtil.Encode(KeyText)

            RegKeyPrefix = StringResources.ReadString(42916) & RegKeyPrefix & StringResources.ReadString(42939)
            Return RegKeyPrefix
        Catch
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Backs FilePath despite its name.
    ''' </summary>
    Dim ProductCode As String
    ''' <summary>
    ''' The getter fills a Nothing or empty value with GetDefaultFilePath and keeps it, so later
    ''' reads return the same path. Setting Nothing or "" brings back the default on the next read.
    ''' </summary>
    Property FilePath() As String
        Get
            If ProductCode Is Nothing OrElse ProductCode.Length = 0 Then
                ProductCode = GetDefaultFilePath()
            End If
            Return ProductCode
        End Get
        Set(ByVal value As String)
            ProductCode = value
        End Set
    End Property

    ' Assembly Resource Manager prefix
    Private ProductVersion As String
    ''' <summary>
    ''' Exposes ProductVersion, the resource name split and read by TryLoad's resource branch.
    ''' </summary>
    Property OwnerEmail() As String
        Get
            Return ProductVersion
        End Get
        Set(ByVal value As String)
            ProductVersion = value
        End Set
    End Property

End Class
