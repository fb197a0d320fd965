Imports Melretro.RADIUS.Common
Imports Xunit

Public Class DictionaryTests

    <Fact>
    Public Sub LooksUpByCodeNameAndVendorWithAFreshAttributeEachTime()
        ' Load fills the table every lookup below reads. ServiceTests.SendRequest calls it too
        ' before it builds packets.
        Dictionary.Load()
        Assert.Equal("User-Name", Dictionary.GetAttrib(1).Name)
        Dim Framed As Attribute = Dictionary.GetAttrib("Framed-IP-Address")
        Assert.Equal(8, Framed.Code)
        Assert.Equal("ipaddr", Framed.Type)
        Framed.Values.Add("10.0.0.1")
        ' Each lookup returns a new Attribute, so the value added to Framed is not on this one.
        Assert.Empty(Dictionary.GetAttrib("Framed-IP-Address").Values)
        ' Vendor 311, vendor type 11.
        Assert.Equal("MS-CHAP-Challenge", Dictionary.GetVSA(311, 11).Name)
        ' A Cisco AV-pair named by its value keeps the vendor type it came with.
        Dim CallType As Attribute = Dictionary.GetVSA(9, 1, "h323-call-type")
        Assert.Equal("h323-call-type", CallType.Name)
        Assert.Equal(1, CallType.VendorType)
        ' Code 250 has no entry, and the lookup gives Nothing instead of throwing.
        Assert.Null(Dictionary.GetAttrib(250))
    End Sub

End Class
