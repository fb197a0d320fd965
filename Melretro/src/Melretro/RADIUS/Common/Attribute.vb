Namespace Melretro.RADIUS.Common

''' <summary>
''' A RADIUS attribute as the dictionary defines it, with the values a packet holds for it.
''' Type is "string", "octets", "ipaddr" or "integer". VendorID is 0 for a standard attribute;
''' Code is then its type byte, otherwise VendorType is the vendor's type byte.
''' </summary>
Public Class Attribute
    Public Name As String
    Public Code As Integer
    Public Type As String
    Public VendorID As Integer
    Public VendorType As Integer
    Public Values As New ArrayList

    Public Sub New(ByVal AttribName As String, ByVal AttribCode As Integer, ByVal AttribType As String, ByVal Vendor As Integer, ByVal VendorCode As Integer)
        Name = AttribName
        Code = AttribCode
        Type = AttribType
        VendorID = Vendor
        VendorType = VendorCode
    End Sub

    ''' <summary>
    ''' The same definition with no values.
    ''' </summary>
    Public Function Copy() As Attribute
        Return New Attribute(Name, Code, Type, VendorID, VendorType)
    End Function

    ''' <summary>
    ''' Encodes one value to this attribute's type; a value of no bytes gives no attribute.
    ''' </summary>
    Public Function Encode(ByVal Value As Object) As Byte()
        Dim Data() As Byte
        If TypeOf Value Is Byte() Then
            Data = CType(Value, Byte())
        Else
            Select Case Type
                Case "integer"
                    ' The low 32 bits, so values up to 4294967295 fit.
                    Data = ByteUtils.Int2Byte(BitConverter.ToInt32(BitConverter.GetBytes(CLng(Value)), 0))
                Case "ipaddr"
                    Data = Net.IPAddress.Parse(CStr(Value)).GetAddressBytes
                Case Else
                    Data = Text.Encoding.UTF8.GetBytes(CStr(Value))
            End Select
        End If
        If Data.Length = 0 Then Return Data ' an empty value is not sent (RFC 2865 5)
        If VendorID = 0 Then Return ByteUtils.MergeArrays(New Byte() {CByte(Code), CByte(Data.Length + 2)}, Data)
        Return ByteUtils.MergeArrays(New Byte() {26, CByte(Data.Length + 8)}, ByteUtils.Int2Byte(VendorID), New Byte() {CByte(VendorType), CByte(Data.Length + 2)}, Data)
    End Function

End Class

End Namespace
