Imports Epc
Imports System.Text

Namespace Global.RenleTro
  ''' <summary>
  ''' Gives the base licensing class a machine code taken from the device ESN; this class only
  ''' stores the two constructor keys.
  ''' </summary>
  Public Class ReaderCryptoLicense
    Inherits Epc.LicenseManager2
    Private mKey1 As String
    Private mKey2 As String

    Public Sub New(ByVal Key1 As String, ByVal Key2 As String)
      MyBase.New()
      mKey1 = Key1
      mKey2 = Key2
    End Sub

    ''' <summary>
    ''' Returns the ESN as UTF-8 bytes, or Nothing when the ESN is null or empty.
    ''' </summary>
    Public Overrides Function GetLocalMachineCode() As Byte()
      Dim machineCode As Byte()
      Dim cpuSerNum As String
      Dim cpuIdInfo As Epc.DeviceIdReader = New Epc.DeviceIdReader

      machineCode = Nothing
      cpuSerNum = cpuIdInfo.Esn
      If Not String.IsNullOrEmpty(cpuSerNum) Then
        machineCode = ASCIIEncoding.UTF8.GetBytes(cpuSerNum)
      End If

      Return machineCode
    End Function
  End Class
End Namespace
