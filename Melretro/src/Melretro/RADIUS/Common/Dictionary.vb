Namespace Melretro.RADIUS.Common

''' <summary>
''' The attribute definitions, read from the file "dictionary" in the server's folder: one a line,
''' "Name Code Type" for a standard attribute and "Name VendorType Type VendorID" for a vendor's;
''' '#' starts a comment. Every lookup returns a fresh Attribute with no values.
''' </summary>
Public Class Dictionary

    Private Shared ByName As New Hashtable(StringComparer.OrdinalIgnoreCase)
    Private Shared ByCode As New Hashtable

    ''' <summary>
    ''' (Re)loads the file; the old definitions stay until the new ones are read.
    ''' </summary>
    Public Shared Sub Load()
        Dim Names As New Hashtable(StringComparer.OrdinalIgnoreCase)
        Dim Codes As New Hashtable
        For Each Line As String In IO.File.ReadAllLines(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dictionary"))
            Dim Fields() As String = Line.Split("#"c)(0).Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If Fields.Length < 3 Then Continue For
            Dim Attrib As Attribute
            If Fields.Length > 3 Then
                Attrib = New Attribute(Fields(0), 26, Fields(2).ToLower, CInt(Fields(3)), CInt(Fields(1)))
            Else
                Attrib = New Attribute(Fields(0), CInt(Fields(1)), Fields(2).ToLower, 0, 0)
            End If
            Names(Attrib.Name) = Attrib
            Codes(Key(Attrib.VendorID, Attrib.VendorType, Attrib.Code)) = Attrib
        Next
        ByName = Names
        ByCode = Codes
    End Sub

    Private Shared Function Key(ByVal VendorID As Integer, ByVal VendorType As Integer, ByVal Code As Integer) As String
        If VendorID = 0 Then Return Code.ToString
        Return VendorID & ":" & VendorType
    End Function

    Private Shared Function Fresh(ByVal Attrib As Object) As Attribute
        If Attrib Is Nothing Then Return Nothing
        Return CType(Attrib, Attribute).Copy
    End Function

    Public Shared Function GetAttrib(ByVal Code As Integer) As Attribute
        Return Fresh(ByCode(Key(0, 0, Code)))
    End Function

    Public Shared Function GetAttrib(ByVal Name As String) As Attribute
        Return Fresh(ByName(Name))
    End Function

    Public Shared Function GetVSA(ByVal VendorID As Integer, ByVal VendorType As Integer) As Attribute
        Return Fresh(ByCode(Key(VendorID, VendorType, 26)))
    End Function

    ''' <summary>
    ''' For vendors whose values carry the attribute's name ("h323-call-type=..."): the attribute of
    ''' that name, kept on the vendor id and type it came with; else as GetVSA(VendorID, VendorType).
    ''' </summary>
    Public Shared Function GetVSA(ByVal VendorID As Integer, ByVal VendorType As Integer, ByVal Name As String) As Attribute
        Dim Attrib As Attribute = GetAttrib(Name)
        If Attrib Is Nothing OrElse Attrib.VendorID = 0 Then Return GetVSA(VendorID, VendorType)
        Attrib.VendorID = VendorID
        Attrib.VendorType = VendorType
        Return Attrib
    End Function

End Class

End Namespace
