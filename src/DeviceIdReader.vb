' Reads a unit's unique ID bytes and ESN string through a native RCM API, choosing between
' Rcm2API32.dll and RcmAPI32.dll by the shared UseRcm2 flag. The constructor runs CheckVersion to
' open or count an RCM2 session, then both getters, then CloseRCM, which undoes CheckVersion's
' counting. UseRcm2 and OpenCount are shared by every instance, so nested readers only adjust the
' count. A failure in either getter is caught in the constructor and stored as Nothing, so
' UniqueId and Esn can be Nothing.
Imports System.Runtime.InteropServices

Friend NotInheritable Class DeviceIdReader
    Public Shared UseRcm2 As Boolean = EmbeddedData.ReadInt32(248) <> 0
    Public Shared OpenCount As UInteger = CUInt(EmbeddedData.ReadInt32(252))

    ''' <summary>
    ''' VB runs shared field initializers before this body, so the values set here replace those
    ''' above before any instance is built.
    ''' </summary>
    Shared Sub New()
        UseRcm2 = EmbeddedData.ReadInt32(256) <> 0
        OpenCount = CUInt(EmbeddedData.ReadInt32(260))
    End Sub

    Public Sub New()
        CheckVersion()
        Try
            ' Each getter is wrapped on its own, so a failed ID read still lets the ESN read and
            ' CloseRCM run.
            mHardwareId = GetHardwareIdFromRCM()
        Catch
            mHardwareId = Nothing
        End Try

        Try
            mHardwareIdString = GetHardwareIdStringFromRCM()
        Catch
            mHardwareIdString = Nothing
        End Try
        ' CloseRCM must follow both reads because it may end the RCM2 session that CheckVersion
        ' opened.
        CloseRCM()
    End Sub

    Private Shared Sub CloseRCM()
        If UseRcm2 Then
            ' When OpenCount equals the first stored value, nothing is closed; when it is above
            ' the second, the count is reduced by a stored amount and the session is kept open for
            ' other readers.
            If OpenCount = EmbeddedData.ReadInt32(180) Then
                Return
            End If
            If OpenCount > EmbeddedData.ReadInt32(184) Then
                OpenCount = CUInt(OpenCount - EmbeddedData.ReadInt32(188))
                Return
            End If
            Dim closeResult As UInteger
            Dim status As ResultCode = CType(EmbeddedData.ReadInt32(192) And &HFFFFFFFFL, ResultCode)
            ' The count is reset before RCM2_Close, so it stays reset even if the close throws.
            OpenCount = CUInt(EmbeddedData.ReadInt32(196))
            Try
                closeResult = RCM2_Close()
            Catch ex As Exception
                Throw New Exception(StringResources.ReadString(360) & ex.Message)
            End Try
            If closeResult <> EmbeddedData.ReadInt32(200) Then
                ' A code outside ResultCode is shown with format string 397; a defined code such
                ' as &HA0000003UI is concatenated by name, giving a message ending in
                ' "ErrorCode03".
                If Not [Enum].IsDefined(status.GetType(), closeResult) Then
                    Throw New Exception(StringResources.ReadString(360) & closeResult.ToString(StringResources.ReadString(397)))
                End If
                status = CType(closeResult, ResultCode)
                Throw New Exception(String.Concat(StringResources.ReadString(360), status))
            End If
        End If
    End Sub


    Public ReadOnly Property UniqueId() As Byte()
        Get
            Return mHardwareId
        End Get
    End Property


    Public ReadOnly Property Esn() As String
        Get
            Return mHardwareIdString
        End Get
    End Property

    Public ReadOnly Property UniqueIdText() As String
        Get
            ' Joins the ID bytes with format string 461 and an empty separator; this depends on
            ' UniqueId not being Nothing.
            Return ArrayOps.JoinFormatted(UniqueId, StringResources.ReadString(461), "")
        End Get
    End Property


#Region " Private Helper Methods "

    Private Shared Sub CheckVersion()
        ' openFailed starts from stored data and only the MissingMethodException handler can
        ' change it before the status check.
        Dim openFailed As Boolean = (EmbeddedData.ReadInt32(144) And &HFF) <> 0
        If Not UseRcm2 Then
            Return
        End If
        ' When a session is already counted as open, only the count is adjusted and RCM2_Open is
        ' not called again.
        If OpenCount > EmbeddedData.ReadInt32(148) Then
            OpenCount = CUInt(OpenCount + EmbeddedData.ReadInt32(152))
            Return
        End If
        Dim status As ResultCode
        Try
            status = CType(RCM2_Open(), ResultCode)
        Catch ex As MissingMethodException
            ' A missing entry point switches UseRcm2 from stored data and sets openFailed, which
            ' skips the status check below; any other exception is wrapped with string 325.
            UseRcm2 = EmbeddedData.ReadInt32(156) <> 0
            openFailed = (EmbeddedData.ReadInt32(160) And &HFF) <> 0
        Catch ex As Exception
            Throw New Exception(StringResources.ReadString(325) & ex.Message)
        End Try
        If Not openFailed Then
            If status <> CType(EmbeddedData.ReadInt32(164) And &HFFFFFFFFL, ResultCode) Then
                Throw New Exception(String.Concat(StringResources.ReadString(325), status))
            End If
            ' UseRcm2 and OpenCount are updated only after a successful open.
            UseRcm2 = EmbeddedData.ReadInt32(168) <> 0
            OpenCount = CUInt(EmbeddedData.ReadInt32(172))
        End If
        openFailed = (EmbeddedData.ReadInt32(176) And &HFF) <> 0
    End Sub


    Private Shared Function GetHardwareIdFromRCM() As Byte()
        Dim result As ResultCode = CType(EmbeddedData.ReadInt32(216) And &HFFFFFFFFL, ResultCode)
        Dim newArray As Byte() = Nothing
        Dim uniqueID As UniqueIdData
        uniqueID = New UniqueIdData()
        ' Size is the marshaled size of the whole structure, 8 header bytes plus the 24-byte
        ' array, so the native call can tell how much room it has.
        uniqueID.Header.Size = CUInt(Marshal.SizeOf(GetType(UniqueIdData)))
        uniqueID.Header.Version = CUInt(EmbeddedData.ReadInt32(220))
        Try
            If UseRcm2 Then
                result = CType(RCM2_GetUniqueUnitIdEx(uniqueID), ResultCode)
            Else
                result = CType(RCM_GetUniqueUnitIdEx(uniqueID), ResultCode)
            End If

            If result = CType(EmbeddedData.ReadInt32(224) And &HFFFFFFFFL, ResultCode) Then
                ' The length comes from the Size the native call left in the header, minus the
                ' 8-byte header, adjusted by a stored value.
                newArray = New Byte(CInt(uniqueID.Header.Size - Marshal.SizeOf(GetType(DataHeader)) - 1) + EmbeddedData.ReadInt32(228) - 1) {}

                Dim ndx As Integer = EmbeddedData.ReadInt32(232)
                ' Copies byte by byte from the marshaled UniqueId array, using stored start, bound
                ' and step values.
                While ndx <= newArray.Length - EmbeddedData.ReadInt32(236)
                    newArray(ndx) = uniqueID.UniqueId(ndx)

                    ndx += EmbeddedData.ReadInt32(240)
                End While
            End If
        Catch e As Exception
            ' Failures from the native call and from the copy are both rethrown with the string
            ' 400 prefix, which the constructor then turns into Nothing.
            Throw New Exception(StringResources.ReadString(400) & e.Message)
        End Try

        ' A result that is not success also throws, naming the ResultCode as CloseRCM does.
        If result <> CType(EmbeddedData.ReadInt32(244) And &HFFFFFFFFL, ResultCode) Then
            Throw New Exception(String.Concat(StringResources.ReadString(400), result))
        End If
        Return newArray
    End Function

    Private Shared Function GetHardwareIdStringFromRCM() As String
        Dim uniqueID As EsnData
        Dim result As ResultCode = CType(EmbeddedData.ReadInt32(204) And &HFFFFFFFFL, ResultCode)
        Dim hardwareIdString As String

        hardwareIdString = ""
        uniqueID = New EsnData()
        ' The header is filled in the same way as in GetHardwareIdFromRCM so the native side knows
        ' the buffer size.
        uniqueID.Header.Size = CUInt(Marshal.SizeOf(GetType(EsnData)))
        uniqueID.Header.Version = CUInt(EmbeddedData.ReadInt32(208))
        Try
            If UseRcm2 Then
                result = CType(RCM2_GetESN(uniqueID), ResultCode)
            Else
                result = CType(RCM_GetESN(uniqueID), ResultCode)
            End If

            ' Unlike the byte ID read, a failed or non-success ESN read gives an empty string and
            ' does not throw, so Esn is usually "" and not Nothing.
            If result = CType(EmbeddedData.ReadInt32(212) And &HFFFFFFFFL, ResultCode) Then
                hardwareIdString = uniqueID.Esn.ToString()
            End If
        Catch e As Exception
            ' Leave hardwareIdString blank
        End Try

        Return hardwareIdString
    End Function

#End Region

#Region " Private Variables "
    ' Instance variables
    Private mHardwareId As Byte()
    Private mHardwareIdString As String

#End Region


#Region "RcmApi Client Definitions"
    ' Enums

    Friend Enum ResultCode As UInteger
        ''' <summary>
        ''' Codes outside this list still reach CloseRCM, which formats them numerically.
        ''' </summary>
        Success = 0UI
        ErrorCode01 = &HA0000001UI
        ErrorCode02 = &HA0000002UI
        ErrorCode03 = &HA0000003UI
        ErrorCode04 = &HA0000004UI
        ErrorCode05 = &HA0000005UI
        ErrorCode06 = &HA0000006UI
        ErrorCode07 = &HA0000007UI
        ErrorCode08 = &HA0000008UI
        ErrorCode09 = &HA0000009UI
        ErrorCode10 = &HA000000AUI
        ErrorCode11 = &HA000000BUI
        ErrorCode12 = &HA000000CUI
        ErrorCode13 = &HA000000DUI
        ErrorCode14 = &HA000000EUI
        ErrorCode15 = &HA000000FUI
        ErrorCode16 = &HA0000010UI
        ErrorCode17 = &HA0000011UI
        ErrorCode18 = &HA0000012UI
        ErrorCode19 = &HA0000013UI
        ErrorCode20 = &HA0000014UI
        ErrorCode21 = &HA0000015UI
        ErrorCode22 = &HA0000016UI
        ErrorCode23 = &HA0000017UI
        ErrorCode24 = &HA0000018UI
    End Enum

    ' Structures

    Friend Structure DataHeader
        ''' <summary>
        ''' Size must be set to the marshaled size of the enclosing structure before each native
        ''' call.
        ''' </summary>
        Friend Size As UInteger
        Friend Version As UInteger
    End Structure

    Friend Structure UniqueIdData
        Friend Header As DataHeader
        ''' <summary>
        ''' The marshaler copies exactly 24 bytes inline, so the native call fills a new 24-byte
        ''' array.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=24)> _
        Friend UniqueId As Byte()
    End Structure


    Friend Structure EsnData
        Friend Header As DataHeader
        Friend Reserved1 As UInteger
        Friend Reserved2 As UInteger
        ''' <summary>
        ''' ByValTStr counts the terminating null within its 18 characters, so the ESN holds at most
        ''' 17.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=18)> _
        Friend Esn As String
    End Structure

#End Region

    ''' <summary>
    ''' Both DLLs export the same entry names; the RCM2_ prefix only tells the managed declarations
    ''' apart.
    ''' </summary>
    <DllImport("RcmAPI32.dll", EntryPoint:="RCM_GetESN")> _
    Private Shared Function RCM_GetESN(ByRef esn As EsnData) As UInteger
    End Function

    <DllImport("RcmAPI32.dll", EntryPoint:="RCM_GetUniqueUnitIdEx")> _
    Private Shared Function RCM_GetUniqueUnitIdEx( _
        ByRef uniqueID As UniqueIdData _
        ) As UInteger
    End Function

    <DllImport("Rcm2API32.dll", EntryPoint:="RCM_Open")> _
    Private Shared Function RCM2_Open() As UInteger
    End Function

    <DllImport("Rcm2API32.dll", EntryPoint:="RCM_Close")> _
    Private Shared Function RCM2_Close() As UInteger
    End Function

    <DllImport("Rcm2API32.dll", EntryPoint:="RCM_GetESN")> _
    Private Shared Function RCM2_GetESN( _
    ByRef esn As EsnData) As UInteger
    End Function

    <DllImport("Rcm2API32.dll", EntryPoint:="RCM_GetUniqueUnitIdEx")> _
    Private Shared Function RCM2_GetUniqueUnitIdEx( _
    ByRef uniqueID As UniqueIdData _
    ) As UInteger
    End Function

End Class
