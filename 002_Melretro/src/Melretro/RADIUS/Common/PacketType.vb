Namespace Melretro.RADIUS.Common

''' <summary>
''' Each value is the RADIUS packet code byte, so renumbering breaks packet decoding.
''' </summary>
Public Enum PacketType
    Access_Request = 1
    Access_Accept = 2
    Access_Reject = 3
    Accounting_Request = 4
    Accounting_Response = 5
    Access_Challenge = 11
    Disconnect_Request = 40
    Disconnect_ACK = 41
    Disconnect_NAK = 42
End Enum

End Namespace
