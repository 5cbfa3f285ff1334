''' <summary>
''' What the licence engine has found so far. Failures add their flag to Status.
''' </summary>
<Flags()> _
Public Enum LicenseHost As Integer
    None = 0
    Trial = 1
    ActivationFailed = 2
    LicenseeLookupFailed = 4
End Enum

Public Enum LicenseState As Integer
    Unknown = 0
    Unlicensed = 1
End Enum

''' <summary>
''' Which parts of an AssemblyName a licence stores.
''' </summary>
<Flags()> _
Friend Enum NameFlags As Byte
    None = 0
End Enum

Namespace Global

    ''' <summary>
    ''' The flag byte stored with a licence.
    ''' </summary>
    <Flags()> _
    Friend Enum StatusFlags As Byte
        None = 0
        Activated = 1
    End Enum

End Namespace
