' Names RADIUS packet kinds; each number matches the standard packet Code value, including the 40
' to 42 disconnect codes.
Namespace Melretro.RADIUS.Common

Public Enum PacketType
    AccessRequest = 1
    AccessAccept = 2
    AccessReject = 3
    AccountingRequest = 4
    AccountingResponse = 5
    AccessChallenge = 11
    DisconnectRequest = 40
    DisconnectACK = 41
    DisconnectNAK = 42
End Enum

End Namespace
