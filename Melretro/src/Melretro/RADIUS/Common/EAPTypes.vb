' Gives names to three EAP method type codes, using their standard numbers.
Namespace Melretro.RADIUS.Common

''' <summary>
''' EAP-Types
''' </summary>
Public Enum EAPTypes
    MD5_Challenge = 4
    EAP_TLS = 13
    MSCHAP_V2 = 29
End Enum

End Namespace
