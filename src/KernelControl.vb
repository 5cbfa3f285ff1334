' Gets a hardware ID from the Windows CE kernel through KernelIoControl, retrying with a larger
' output buffer until the call succeeds. The filled buffer holds two offset/length pairs, and the
' bytes of both ranges are copied in order into HardwareId. The same bytes, formatted one at a
' time with format string 312, are returned as a string.
Imports System.Text
Imports System.ComponentModel
Imports System.Runtime.InteropServices


Friend NotInheritable Class KernelControl
   Private Const ERROR_NOT_SUPPORTED As Integer = 50
   Private Const ERROR_INSUFFICIENT_BUFFER As Integer = 122

   <DllImport("CoreDll.dll", EntryPoint:="KernelIoControl", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
   Public Shared Function KernelIoControl(ByVal dwIoControlCode As Integer, ByVal InBuf As IntPtr, ByVal dwInBufSize As Integer, ByVal cbOutputBuffer() As Byte, ByVal dwOutBufSize As Integer, ByRef dwBytesReturned As Integer) As Boolean
   End Function

   Private Shared METHOD_BUFFERED As Integer = EmbeddedData.ReadInt32(120)
   Private Shared FILE_ANY_ACCESS As Integer = EmbeddedData.ReadInt32(124)
   Private Shared FILE_DEVICE_UNKNOWN As Integer = EmbeddedData.ReadInt32(128)

   ''' <summary>
   ''' Built by multiplying and OR-ing stored values; shared initializers run in declaration order,
   ''' so the three fields above are set before this is computed.
   ''' </summary>
   Private Shared CTL_CODE As Integer = EmbeddedData.ReadInt32(132) * FILE_DEVICE_UNKNOWN Or EmbeddedData.ReadInt32(136) * FILE_ANY_ACCESS Or EmbeddedData.ReadInt32(140) Or METHOD_BUFFERED


   Friend Shared Function ReadBufferHex(ByRef HardwareId As Byte()) As String
       Dim Success As Boolean
       Dim ptr As Integer
       Dim Result As Integer
       Dim Maximum As Integer

       Dim inBuffer() As Byte, strHardwareId As StringBuilder, Offset As Integer, Length As Integer

       inBuffer = New Byte(EmbeddedData.ReadInt32(28) - 1) {}
       Success = (EmbeddedData.ReadInt32(32) And &HFF) <> 0
       Maximum = inBuffer.Length
       ' The buffer's own size is written into it at a stored offset, so the kernel call can read
       ' how large the output buffer is.
       BitConverter.GetBytes(Maximum).CopyTo(inBuffer, EmbeddedData.ReadInt32(36))
       ptr = EmbeddedData.ReadInt32(40)
       While Not Success

           ' No input buffer is passed; inBuffer is the output, and the loop repeats until a call
           ' returns True.
           If KernelIoControl(CTL_CODE, IntPtr.Zero, EmbeddedData.ReadInt32(44), inBuffer, Maximum, ptr) Then
               Success = (EmbeddedData.ReadInt32(48) And &HFF) <> 0
           Else
               ' This code is meaningful only because the declaration sets SetLastError:=True.
               Dim KioError As Integer = Marshal.GetLastWin32Error()
               Select Case KioError
                   Case EmbeddedData.ReadInt32(52)
                       Throw New NotSupportedException(StringResources.ReadString(170), New Win32Exception(KioError))

                   ' On this error, the size the kernel reports is read from the buffer, a buffer
                   ' of that size plus a stored amount is made, and the size is written back
                   ' before retrying.
                   Case EmbeddedData.ReadInt32(56)
                       ' Need to resize buffer
                       Maximum = BitConverter.ToInt32(inBuffer, EmbeddedData.ReadInt32(60))
                       inBuffer = New Byte(Maximum + EmbeddedData.ReadInt32(64) - 1) {}
                       BitConverter.GetBytes(Maximum).CopyTo(inBuffer, EmbeddedData.ReadInt32(68))
                   Case Else
                       Throw New Win32Exception(KioError, StringResources.ReadString(279))
               End Select
           End If
       End While

       ' The two offset/length pairs are read from the filled buffer at stored positions.
       Offset = BitConverter.ToInt32(inBuffer, EmbeddedData.ReadInt32(72))

       Length = BitConverter.ToInt32(inBuffer, EmbeddedData.ReadInt32(76))

       Dim DeviceIdOffset As Integer = BitConverter.ToInt32(inBuffer, EmbeddedData.ReadInt32(80))

       Dim DeviceIdLength As Integer = BitConverter.ToInt32(inBuffer, EmbeddedData.ReadInt32(84))

       strHardwareId = New StringBuilder

       For Result = Offset To Offset + Length - EmbeddedData.ReadInt32(88) Step EmbeddedData.ReadInt32(92)
           strHardwareId.Append(String.Format(StringResources.ReadString(312), inBuffer(Result)))
       Next

       ' HardwareId gets Length plus a stored number of bytes, and all of them are copied from
       ' Offset.
       HardwareId = New Byte(Length + EmbeddedData.ReadInt32(96) - 1) {}
       Array.Copy(inBuffer, Offset, HardwareId, EmbeddedData.ReadInt32(100), HardwareId.Length)

       For Result = DeviceIdOffset To DeviceIdOffset + DeviceIdLength - EmbeddedData.ReadInt32(104) Step EmbeddedData.ReadInt32(108)
           strHardwareId.Append(String.Format(StringResources.ReadString(312), inBuffer(Result)))
       Next
       ' ReDim Preserve keeps the bytes already copied and grows the array so the second range can
       ' go after the first.
       ReDim Preserve HardwareId(HardwareId.Length + DeviceIdLength + EmbeddedData.ReadInt32(112) - 1)
       Array.Copy(inBuffer, DeviceIdOffset, HardwareId, Length + EmbeddedData.ReadInt32(116), DeviceIdLength)
       Return strHardwareId.ToString()
   End Function

End Class
