' Exposes one shared codec that turns header and data words, or a text key, into PlacardIdentifier
' tags for TagRegistry. Register adds that instance to the registry, and the Fetch overloads check
' validity before handing back a tag.
Imports System.Text.RegularExpressions

Friend NotInheritable Class FrameCodec
  Inherits LookupBase

#Region "Inner types"
#End Region

#Region "Fields"
  Protected Shared SharedInstance As New FrameCodec
#End Region

#Region "Constructors/initializers"
  Protected Sub New()
    MyBase.New()
  End Sub
#End Region

#Region "Singleton implementation"
  Public Shared ReadOnly Property Instance() As FrameCodec
    Get
      Return SharedInstance
    End Get
  End Property

  Public Shared Sub Register()
    ' Registers the same object that Instance returns, so registry callers and direct callers
    ' share one codec.
    TagRegistry.Register(SharedInstance)
  End Sub
#End Region

#Region "Methods and functions"
  Public Overrides Function IsSupported(ByVal value As Byte) As Boolean
    Dim selected As Byte = value
    ' A byte equal to the stored value gets its own flag; all other bytes share a second flag.
    If selected = EmbeddedData.ReadInt32(3572) Then
      Return EmbeddedData.ReadInt32(3576) <> 0
    End If
    Return EmbeddedData.ReadInt32(3580) <> 0
  End Function

  Public Overrides Function HasKey(ByVal key As String) As Boolean
    Return Regex.IsMatch(key, StringResources.ReadString(6076))
  End Function

  Public Overrides Function Fetch(ByVal header As UInt16, ByVal data() As UInt16) As NonEpcTag
    Return Fetch(EmbeddedData.ReadInt32(3584), header, data)
  End Function

  Public Overrides Function Fetch(ByVal partition As Integer, ByVal header As UInt16, ByVal data() As UInt16) As NonEpcTag
    ' Headers that PlacardIdentifier rejects skip construction; a built tag that fails IsValid
    ' also yields Nothing.
    If Not PlacardIdentifier.IsValidHeader(header) Then
      Return Nothing
    End If
    Dim tag As New PlacardIdentifier(header, data)
    If Not tag.IsValid() Then
      tag = Nothing
    End If
    Return tag
  End Function

  Public Overrides Function FetchByName(ByVal key As String) As NonEpcTag
    Return PlacardIdentifier.ParseUrn(key)
  End Function
#End Region

#Region "Inner class instance variables"
#End Region

#Region "Properties and events"
#End Region
End Class
