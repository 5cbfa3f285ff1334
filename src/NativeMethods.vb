' Declares P/Invoke entry points into coredll.dll for timer-queue timers and semaphores, and into
' mscoree.dll for strong-name signature checks. It also holds integer flag and mode constants. The
' shared constructor fills CoreDllHandle from EmbeddedData before that field or any declared
' function is first used.
Imports System.Runtime.InteropServices

Friend NotInheritable Class NativeMethods

	Friend Const AccessFlagAll As UInteger = 32UI
	Friend Const FlagHighBit As Integer = 32768
	Friend Const FlagRangeMid As Integer = 24576
	Friend Const FlagNone As Integer = 0
	Friend Const FlagLowBit As Integer = 2048
	Friend Const ModeThree As Integer = 3
	Friend Const ModeFour As Integer = 4
	Friend Const ModeOne As Integer = 1
	Friend Const FlagSetOne As Integer = 32771
	Friend Const FlagSetTwo As Integer = 32772
	Friend Const FlagSetThree As Integer = 26625
	Friend Shared CoreDllHandle As IntPtr

	''' <summary>
	''' The callback delegate is handed to native code, so the caller must keep a managed reference
	''' to it while the timer lives; otherwise the garbage collector may collect it while the timer
	''' still fires.
	''' </summary>
	<DllImport("coredll.dll", EntryPoint:="CreateTimerQueueTimer", CharSet:=CharSet.Auto)>
	Friend Shared Function CreateTimerQueueTimer(ByRef timerHandle As IntPtr, ByVal timerQueue As IntPtr, ByVal callback As TimerWaitCallback, ByVal parameter As IntPtr, ByVal dueTime As UInteger, ByVal period As UInteger, ByVal flags As UInteger) As Boolean
	End Function

	<DllImport("coredll.dll", EntryPoint:="DeleteTimerQueueTimer", CharSet:=CharSet.Auto)>
	Friend Shared Function DeleteTimerQueueTimer(ByVal timerQueue As IntPtr, ByVal timerHandle As IntPtr, ByVal completionEvent As IntPtr) As Boolean
	End Function

	<DllImport("coredll.dll", EntryPoint:="CreateSemaphore", CharSet:=CharSet.Auto, SetLastError:=True)>
	Friend Shared Function CreateSemaphore(ByVal semaphoreAttributes As IntPtr, ByVal initialCount As Integer, ByVal maximumCount As Integer, ByVal name As String) As IntPtr
	End Function

	''' <summary>
	''' previousCount receives the count before the release, and SetLastError lets
	''' Marshal.GetLastWin32Error explain a False result.
	''' </summary>
	<DllImport("coredll.dll", EntryPoint:="ReleaseSemaphore", SetLastError:=True)>
	Friend Shared Function ReleaseSemaphore(ByVal semaphoreHandle As IntPtr, ByVal releaseCount As Integer, <Out()> ByRef previousCount As Integer) As Boolean
	End Function

	''' <summary>
	''' wasVerified tells whether a verification actually took place, which the return value alone
	''' does not show.
	''' </summary>
	<DllImport("mscoree.dll", EntryPoint:="StrongNameSignatureVerificationEx", CharSet:=CharSet.Unicode)>
	Friend Shared Function StrongNameSignatureVerificationEx(ByVal filePath As String, ByVal forceVerification As Boolean, ByRef wasVerified As Boolean) As Boolean
	End Function

	Shared Sub New()
		' Runs once per application domain, so CoreDllHandle keeps whatever integer EmbeddedData
		' returns for this offset.
		CoreDllHandle = New IntPtr(EmbeddedData.ReadInt32(28180))
	End Sub

End Class
